namespace ValteMex.Orion.Core.Models.Enums
{
	/// <summary>
	/// The SNMPv3 security level: no authentication and no privacy, authentication only, or both.
	/// </summary>
	public enum SnmpAuthenticationLevel
	{
		NoAuthNoPriv,
		AuthNoPriv,
		AuthPriv
	}
}
