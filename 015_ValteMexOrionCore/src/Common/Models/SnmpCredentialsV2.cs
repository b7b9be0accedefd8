namespace ValteMex.Orion.Core.Common.Models
{
	/// <summary>
	/// The flat SNMP credential a job receives as its credential data: the community string for
	/// SNMPv1/v2c, the user and keys for SNMPv3.
	/// </summary>
	public class SnmpCredentialsV2
	{
		public string CommunityString { get; set; }

		public string SNMPv3UserName { get; set; }

		public ValteMex.Orion.Core.Models.Credentials.SNMPv3PrivacyType SNMPv3PrivacyType { get; set; }

		public string SNMPv3PrivacyPassword { get; set; }

		public bool SNMPV3PrivKeyIsPwd { get; set; }

		public SNMPv3AuthenticationType SNMPv3AuthType { get; set; }

		public string SNMPv3AuthPassword { get; set; }

		public bool SNMPV3AuthKeyIsPwd { get; set; }
	}
}
