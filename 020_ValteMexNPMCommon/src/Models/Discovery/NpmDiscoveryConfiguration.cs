using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Credentials;

namespace ValteMex.NPM.Common.Models.Discovery
{
	/// <summary>
	/// The device an interface discovery asks and how it is reached over SNMP.
	/// </summary>
	public class NpmDiscoveryConfiguration
	{
		public string IPAddress { get; set; }

		public SnmpCredentials SNMPCredentials { get; set; }

		public uint SNMPPort { get; set; }

		/// <summary>
		/// Milliseconds to wait for the device's answer.
		/// </summary>
		public int SNMPTimeout { get; set; }

		public SNMPVersion SNMPVersion { get; set; }

		public string SysObjectId { get; set; }

		public bool DoFullDiscovery { get; set; }
	}
}
