using System;

namespace ValteMex.Orion.Discovery.Contract.Protocols
{
	/// <summary>
	/// The endpoint answers SNMP.
	/// </summary>
	[Serializable]
	public class DiscoveredSnmpContext : DiscoveredProtocolContextBase
	{
		public override string ElementName
		{
			get { return "SNMP"; }
		}
	}
}
