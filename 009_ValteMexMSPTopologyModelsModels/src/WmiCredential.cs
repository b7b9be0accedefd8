/*
 * User name and password credential whose Kind is fixed to WmiCredential. Assignments to Kind are
 * ignored.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class WmiCredential : Credential
    {
        [DataMember] public string UserName { get; set; }
        [DataMember] public string Password { get; set; }

        public override CredentialType Kind { get => CredentialType.WmiCredential; set {} }
    }
}
