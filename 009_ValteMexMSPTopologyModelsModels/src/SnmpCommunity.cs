/*
 * SNMP community-string credential. Kind always returns SnmpCommunity, and setting it has no
 * effect, during deserialization as well.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class SnmpCommunity : Credential
    {
        [DataMember] public string Community { get; set; }
        public override CredentialType Kind { get => CredentialType.SnmpCommunity; set {} }
    }
}
