/*
 * User-based SNMP credential with authentication and privacy keys, their protocols and a security
 * level. Kind is fixed to SnmpCredential, and Clone gives a copy of these settings.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class SnmpCredential : Credential
    {
        [DataMember(Name = "contextName")] public string ContextName { get; set; }
        [DataMember(Name = "securityName")] public string SecurityName { get; set; }
        [DataMember(Name = "authKey")] public string AuthKey { get; set; }
        [DataMember(Name = "authKeyIsPassword")] public bool AuthKeyIsPassword { get; set; }
        [DataMember(Name = "authProtocol")] public SnmpCredentialHash AuthProtocol { get; set; }
        [DataMember(Name = "privKey")] public string PrivacyKey { get; set; }
        [DataMember(Name = "privKeyIsPassword")] public bool PrivacyKeyIsPassword { get; set; }
        [DataMember(Name = "privProtocol")] public SnmpCredentialAlgo PrivacyProtocol { get; set; }
        [DataMember(Name = "securityLevel")] public SnmpCredentialLevel SecurityLevel { get; set; }

        /// <summary>
        /// The empty setter means assigned or deserialized Kind values are discarded.
        /// </summary>
        public override CredentialType Kind { get => CredentialType.SnmpCredential; set {} }

        /// <summary>
        /// Copies the key material, protocols, level, Id and Order, but not Enabled or Meta, so the
        /// clone has Enabled false and Meta null. Assigning Kind in the initializer has no effect.
        /// </summary>
        public SnmpCredential Clone()
        {
            return new SnmpCredential
            {
                Kind = Kind, Id = Id, Order = Order,
                ContextName = ContextName, SecurityName = SecurityName, AuthKey = AuthKey,
                AuthKeyIsPassword = AuthKeyIsPassword, AuthProtocol = AuthProtocol,
                PrivacyProtocol = PrivacyProtocol, PrivacyKey = PrivacyKey,
                PrivacyKeyIsPassword = PrivacyKeyIsPassword, SecurityLevel = SecurityLevel
            };
        }
    }
}
