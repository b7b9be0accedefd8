using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.Models.Discovery
{
	/// <summary>
	/// The part of a discovery job description that belongs to one plug-in.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class DiscoveryPluginJobDescriptionBase
	{
		public DiscoveryPluginJobDescriptionBase()
		{
		}
	}

	/// <summary>
	/// The part of a discovery profile's configuration that belongs to one plug-in.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public abstract class DiscoveryPluginConfigurationBase
	{
	}

	/// <summary>
	/// A discovery profile's configuration: one part per plug-in.
	/// </summary>
	[Serializable]
	public class DiscoveryConfigurationBase
	{
		public DiscoveryConfigurationBase()
		{
			PluginConfigurations = new List<DiscoveryPluginConfigurationBase>();
		}

		public List<DiscoveryPluginConfigurationBase> PluginConfigurations { get; private set; }

		/// <summary>
		/// The first plug-in configuration of type <typeparamref name="T"/>, or null.
		/// </summary>
		public T GetDiscoveryPluginConfiguration<T>() where T : DiscoveryPluginConfigurationBase
		{
			return PluginConfigurations.OfType<T>().FirstOrDefault();
		}
	}

	/// <summary>
	/// What one plug-in found in a discovery.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public abstract class DiscoveryPluginResultBase
	{
	}

	/// <summary>
	/// A discovery's result: one part per plug-in.
	/// </summary>
	[Serializable]
	public class DiscoveryResultBase
	{
		public DiscoveryResultBase()
		{
			PluginResults = new List<DiscoveryPluginResultBase>();
		}

		public List<DiscoveryPluginResultBase> PluginResults { get; private set; }

		/// <summary>
		/// The first plug-in result of type <typeparamref name="T"/>, or null.
		/// </summary>
		public T GetPluginResultOfType<T>() where T : DiscoveryPluginResultBase
		{
			return PluginResults.OfType<T>().FirstOrDefault();
		}
	}

	/// <summary>
	/// Orion Core's own part of a discovery result: the nodes and the pollers they will get.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class CoreDiscoveryPluginResult : DiscoveryPluginResultBase
	{
		public CoreDiscoveryPluginResult()
		{
			DiscoveredNodes = new List<DiscoveredObjects.DiscoveredNode>();
			DiscoveredPollers = new List<DiscoveredObjects.DiscoveredPoller>();
		}

		[DataMember]
		public List<DiscoveredObjects.DiscoveredNode> DiscoveredNodes { get; set; }

		[DataMember]
		public List<DiscoveredObjects.DiscoveredPoller> DiscoveredPollers { get; set; }
	}
}

namespace ValteMex.Orion.Core.Models.DiscoveredObjects
{
	/// <summary>
	/// A node found by discovery; <see cref="OrionNodeId"/> is set once it is (or was already) an Orion node.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class DiscoveredNode
	{
		[DataMember]
		public int NodeID { get; set; }

		[DataMember]
		public int? OrionNodeId { get; set; }

		[DataMember]
		public string MachineType { get; set; }

		[DataMember]
		public string Vendor { get; set; }

		[DataMember]
		public string VendorIcon { get; set; }
	}

	/// <summary>
	/// A poller a discovered object will be polled with.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class DiscoveredPoller
	{
		[DataMember]
		public int NetObjectID { get; set; }

		[DataMember]
		public string NetObjectType { get; set; }

		[DataMember]
		public string PollerType { get; set; }
	}

	/// <summary>
	/// The objects found on one node, as offered for selection in a one-time discovery.
	/// </summary>
	public class DiscoveredObjectTree
	{
		private readonly List<object> treeObjects;

		public DiscoveredObjectTree(IEnumerable<object> treeObjects)
		{
			this.treeObjects = new List<object>(treeObjects);
		}

		public IEnumerable<T> GetAllTreeObjectsOfType<T>()
		{
			return treeObjects.OfType<T>();
		}
	}
}

namespace ValteMex.Orion.Core.Models.Interfaces
{
	/// <summary>
	/// A group of discovered objects shown together for selection.
	/// </summary>
	public interface IDiscoveredObjectGroup
	{
	}

	/// <summary>
	/// A way of selecting discovered objects.
	/// </summary>
	public interface ISelectionType
	{
	}
}

namespace ValteMex.Orion.Core.Models.OldDiscoveryModels
{
	/// <summary>
	/// A discovery result as kept before plug-in results existed.
	/// </summary>
	[Serializable]
	public class DiscoveryResult
	{
		public DiscoveryResult()
		{
			DiscoveryNodes = new List<DiscoveryNode>();
		}

		public int ProfileID { get; set; }

		public List<DiscoveryNode> DiscoveryNodes { get; private set; }
	}

	[Serializable]
	public class DiscoveryNode
	{
		public int NodeID { get; set; }
	}
}
