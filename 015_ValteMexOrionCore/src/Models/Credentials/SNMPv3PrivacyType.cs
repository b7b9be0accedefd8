/*
 * SNMPv3 privacy choices for SnmpCredentialsV3: none, DES, or AES of three key sizes.
 */
namespace ValteMex.Orion.Core.Models.Credentials
{
	public enum SNMPv3PrivacyType
	{
		No,
		DES,
		AES128,
		AES192,
		AES256
	}
}
