using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.Common.Discovery
{
	/// <summary>
	/// A virtualization server found by discovery, as kept for its profile until import.
	/// </summary>
	[Serializable]
	[DataContract(Name = "VimDiscoveryPluginNode", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class VimDiscoveryPluginNode
	{
		public VimDiscoveryPluginNode()
		{
			IpAddresses = new List<string>();
		}

		/// <summary>
		/// The stored row's ID; null for a node not stored yet.
		/// </summary>
		[DataMember]
		public long? Id { get; set; }

		/// <summary>
		/// The discovered node (not the Orion node) this server is.
		/// </summary>
		[DataMember]
		public int NodeId { get; set; }

		[DataMember]
		public int ProfileId { get; set; }

		[DataMember]
		public VirtualizationPlatform Platform { get; set; }

		[DataMember]
		public long ServiceUriId { get; set; }

		[DataMember]
		public long? CredentialId { get; set; }

		/// <summary>
		/// True for an ESX host, false for a vCenter, null when unknown.
		/// </summary>
		[DataMember]
		public bool? IsVMWareEsx { get; set; }

		[DataMember]
		public string ParentVCenterIp { get; set; }

		[DataMember]
		public string ProductName { get; set; }

		[DataMember]
		public string ProductVersion { get; set; }

		[DataMember]
		public List<string> IpAddresses { get; set; }
	}

	/// <summary>
	/// The VMware plug-in's part of a discovery result.
	/// </summary>
	[Serializable]
	[DataContract(Name = "VimDiscoveryPluginResult", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class VimDiscoveryPluginResult : DiscoveryPluginResultBase
	{
		public VimDiscoveryPluginResult()
		{
			Nodes = new List<VimDiscoveryPluginNode>();
		}

		[DataMember]
		public int? ProfileId { get; set; }

		[DataMember]
		public List<VimDiscoveryPluginNode> Nodes { get; set; }
	}

	/// <summary>
	/// The Hyper-V plug-in's part of a discovery result.
	/// </summary>
	[Serializable]
	[DataContract(Name = "HyperVDiscoveryPluginResult", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class HyperVDiscoveryPluginResult : DiscoveryPluginResultBase
	{
		public HyperVDiscoveryPluginResult()
		{
			Nodes = new List<VimDiscoveryPluginNode>();
		}

		[DataMember]
		public int? ProfileId { get; set; }

		[DataMember]
		public List<VimDiscoveryPluginNode> Nodes { get; set; }
	}

	/// <summary>
	/// The Hyper-V host role of a node, offered for selection in a one-time discovery.
	/// </summary>
	[Serializable]
	[DataContract(Name = "DiscoveredHyperV", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class DiscoveredHyperV
	{
		[DataMember]
		public bool IsSelected { get; set; }

		[DataMember]
		public int DiscoveredNodeID { get; set; }
	}
}
