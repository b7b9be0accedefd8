using System;

namespace ValteMex.Orion.Core.Common.Models
{
	/// <summary>
	/// The SNMPv3 authentication of the flat credential <see cref="SnmpCredentialsV2"/>.
	/// </summary>
	public enum SNMPv3AuthenticationType
	{
		None,
		MD5,
		SHA1
	}

	public static class SNMPv3AuthenticationTypeExtensions
	{
		/// <summary>
		/// The same authentication as the credential models' <see cref="ValteMex.Orion.Core.Models.Credentials.SNMPv3AuthType"/>.
		/// </summary>
		public static ValteMex.Orion.Core.Models.Credentials.SNMPv3AuthType GetNetType(this SNMPv3AuthenticationType type)
		{
			switch (type)
			{
				case SNMPv3AuthenticationType.None: return ValteMex.Orion.Core.Models.Credentials.SNMPv3AuthType.No;
				case SNMPv3AuthenticationType.MD5: return ValteMex.Orion.Core.Models.Credentials.SNMPv3AuthType.MD5;
				case SNMPv3AuthenticationType.SHA1: return ValteMex.Orion.Core.Models.Credentials.SNMPv3AuthType.SHA1;
				default:
					throw new ArgumentOutOfRangeException(nameof(type), type, null);
			}
		}
	}
}
