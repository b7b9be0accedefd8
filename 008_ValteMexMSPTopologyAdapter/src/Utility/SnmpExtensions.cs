/*
 * Converts the adapter's SNMPv3 credential enums into the engine's authentication, privacy and
 * security-level types. Each method maps every listed value by name and throws
 * ArgumentOutOfRangeException for any other value, such as an undefined number cast to the enum.
 * No method falls back to a default, so a bad credential setting fails during conversion instead
 * of producing a weaker setting.
 */
using System;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.Orion.Core.Models.Credentials;
using ValteMex.Orion.Core.Models.Enums;

namespace ValteMex.MSP.Topology.Adapter.Utility
{
    static class SnmpExtensions
    {
        /// <summary>
        /// NoAuth, Md5 and Sha1 map to No, MD5 and SHA1.
        /// </summary>
        public static SNMPv3AuthType UnNormalize(this SnmpCredentialHash type)
        {
            switch (type)
            {
                case SnmpCredentialHash.NoAuth: return SNMPv3AuthType.No;
                case SnmpCredentialHash.Md5: return SNMPv3AuthType.MD5;
                case SnmpCredentialHash.Sha1: return SNMPv3AuthType.SHA1;
                default:
                    throw new ArgumentOutOfRangeException(nameof(type), type, null);
            }
        }

        /// <summary>
        /// The four ciphers map by name, and None maps to No.
        /// </summary>
        public static SNMPv3PrivacyType UnNormalize(this SnmpCredentialAlgo type)
        {
            switch (type)
            {
                case SnmpCredentialAlgo.Des: return SNMPv3PrivacyType.DES;
                case SnmpCredentialAlgo.Aes128: return SNMPv3PrivacyType.AES128;
                case SnmpCredentialAlgo.Aes192: return SNMPv3PrivacyType.AES192;
                case SnmpCredentialAlgo.Aes256: return SNMPv3PrivacyType.AES256;
                case SnmpCredentialAlgo.None: return SNMPv3PrivacyType.No;
                default:
                    throw new ArgumentOutOfRangeException(nameof(type), type, null);
            }
        }

        /// <summary>
        /// Levels map in order of strength: None gives NoAuthNoPriv, Authentication gives
        /// AuthNoPriv, and Privacy gives AuthPriv.
        /// </summary>
        public static SnmpAuthenticationLevel UnNormalize(this SnmpCredentialLevel type)
        {
            switch (type)
            {
                case SnmpCredentialLevel.None: return SnmpAuthenticationLevel.NoAuthNoPriv;
                case SnmpCredentialLevel.Authentication: return SnmpAuthenticationLevel.AuthNoPriv;
                case SnmpCredentialLevel.Privacy: return SnmpAuthenticationLevel.AuthPriv;
                default:
                    throw new ArgumentOutOfRangeException(nameof(type), type, null);
            }
        }
    }
}
