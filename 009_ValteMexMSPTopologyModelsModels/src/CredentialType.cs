/*
 * Names the credential kinds. Each shown Credential subclass returns one fixed value from its Kind
 * override, and Unspecified is the default of the base class.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum CredentialType
    {
        [EnumMember]
        Unspecified,
        [EnumMember]
        SnmpCommunity,
        [EnumMember]
        SnmpCredential,
        [EnumMember]
        WmiCredential,
        [EnumMember]
        VimCredential
    }
}
