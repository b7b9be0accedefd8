/*
 * Authentication hash choices for SNMP credentials. NoAuth, Md5 and Sha1 are equal-valued aliases
 * of the first three members and have no EnumMember attributes.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum SnmpCredentialHash
    {
        [EnumMember(Value = "")]
        None,
        [EnumMember(Value = "md5")]
        MD5,
        [EnumMember(Value = "sha1")]
        SHA1,
        NoAuth = None,
        Md5 = MD5,
        Sha1 = SHA1
    }
}
