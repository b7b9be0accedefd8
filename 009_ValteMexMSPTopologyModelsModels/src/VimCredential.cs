/*
 * User name and password credential whose Kind is fixed to VimCredential. Assignments to Kind are
 * ignored.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class VimCredential : Credential
    {
        [DataMember] public string UserName { get; set; }
        [DataMember] public string Password { get; set; }

        public override CredentialType Kind { get => CredentialType.VimCredential; set {} }
    }
}
