/*
 * Defines the SNMP credential security levels, serialized by data contracts under their standard
 * noAuthNoPriv, authNoPriv and authPriv names.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
	[DataContract(Namespace = Constants.SerializationNamespace)]
	public enum SnmpCredentialLevel
	{
		[EnumMember(Value = "noAuthNoPriv")] NoAuthNoPrivacy = 0,
		[EnumMember(Value = "authNoPriv")] AuthNoPrivacy = 1,
		[EnumMember(Value = "authPriv")] AuthPrivacy = 3,
		/// <summary>
		/// These aliases reuse the values above, so each compares equal to its matching member.
		/// </summary>
		None = NoAuthNoPrivacy,
		Authentication = AuthNoPrivacy,
		Privacy = AuthPrivacy
	}
}
