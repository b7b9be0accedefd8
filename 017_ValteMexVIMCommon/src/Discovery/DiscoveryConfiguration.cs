using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.Models.Discovery;

namespace ValteMex.VIM.Common.Configuration
{
	/// <summary>
	/// The VMware part of a discovery profile: whether to look for vSphere services, and with which
	/// credentials of the shared store ("VIM" owner).
	/// </summary>
	[Serializable]
	[DataContract(Name = "VimDiscoveryPluginConfiguration", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class VimDiscoveryPluginConfiguration : DiscoveryPluginConfigurationBase
	{
		public VimDiscoveryPluginConfiguration()
		{
			SelectedVmWareCredentials = new List<long>();
		}

		[DataMember]
		public bool IsDiscoveryForVimEnabled { get; set; }

		[DataMember]
		public List<long> SelectedVmWareCredentials { get; set; }
	}

	/// <summary>
	/// The Hyper-V part of a discovery profile; Hyper-V discovery has no settings of its own.
	/// </summary>
	[Serializable]
	[DataContract(Name = "HyperVDiscoveryPluginConfiguration", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class HyperVDiscoveryPluginConfiguration : DiscoveryPluginConfigurationBase
	{
		public HyperVDiscoveryPluginConfiguration()
		{
		}
	}
}
