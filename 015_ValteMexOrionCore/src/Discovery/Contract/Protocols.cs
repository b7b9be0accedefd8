using System;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Pollers.Framework;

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

	/// <summary>
	/// The endpoint answers WMI; what a WMI poller needs to reach it.
	/// </summary>
	[Serializable]
	public class DiscoveredWmiContext : DiscoveredProtocolContextBase
	{
		public override string ElementName
		{
			get { return "WMI"; }
		}

		public GlobalSettingsBase GlobalSettings { get; set; }

		public SettingsBase Settings { get; set; }

		public Credential Credentials { get; set; }
	}
}
