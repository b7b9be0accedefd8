using System;
using System.Collections.Generic;

namespace ValteMex.Orion.Discovery.Contract
{
	/// <summary>
	/// Anything the discovery engine records: an endpoint, or a feature or protocol found on one.
	/// Its values are kept in <see cref="InternalProperties"/> by key.
	/// </summary>
	[Serializable]
	public abstract class DiscoveredElement
	{
		private readonly Dictionary<string, DiscoveredPropertyBase> internalProperties = new Dictionary<string, DiscoveredPropertyBase>();

		public abstract string ElementName { get; }

		public IDictionary<string, DiscoveredPropertyBase> InternalProperties
		{
			get { return internalProperties; }
		}
	}
}

namespace ValteMex.Orion.Discovery.Contract.Features
{
	/// <summary>
	/// Something an activity found an endpoint to be or to offer (a device kind, a server role).
	/// </summary>
	[Serializable]
	public abstract class DiscoveredFeatureBase : DiscoveredElement
	{
	}
}

namespace ValteMex.Orion.Discovery.Contract.Protocols
{
	/// <summary>
	/// A protocol an endpoint answers on, with what is needed to talk to it.
	/// </summary>
	[Serializable]
	public abstract class DiscoveredProtocolContextBase : DiscoveredElement
	{
		public virtual string ProtocolType
		{
			get { return ElementName; }
		}
	}
}
