namespace ValteMex.Orion.Core.Common.Models
{
	/// <summary>
	/// The SNMP protocol version a device is polled with.
	/// </summary>
	public enum SNMPVersion
	{
		SNMP1,
		SNMP2c,
		SNMP3
	}
}
