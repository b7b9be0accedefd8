/*
 * SNMPv3 authentication choices for SnmpCredentialsV3: none, MD5 or SHA1.
 */
namespace ValteMex.Orion.Core.Models.Credentials
{
	public enum SNMPv3AuthType
	{
		No,
		MD5,
		SHA1
	}
}
