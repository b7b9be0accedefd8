/*
 * Privacy algorithm choices for SNMP credentials. The first five members carry EnumMember values
 * that set their serialized form.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum SnmpCredentialAlgo
    {
        [EnumMember(Value = "")]
        None,

        [EnumMember(Value = "des")]
        DES,

        [EnumMember(Value = "aes128")]
        AES128,

        [EnumMember(Value = "aes192")]
        AES192,

        [EnumMember(Value = "aes256")]
        AES256,

        /// <summary>
        /// These are aliases with the same numeric values as the members above, so Des and DES
        /// compare equal. The aliases carry no EnumMember attribute.
        /// </summary>
        Des = DES,

        Aes128 = AES128,

        Aes192 = AES192,

        Aes256 = AES256
    }
}
