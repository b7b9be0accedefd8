/*
 * Base credential contract for discovery jobs. The KnownType attributes let the data contract
 * serializer read and write the four subclasses wherever a Credential is declared, such as in
 * TopologyJob.Credentials.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    [KnownType(typeof(WmiCredential))]
    [KnownType(typeof(VimCredential))]
    [KnownType(typeof(SnmpCommunity))]
    [KnownType(typeof(SnmpCredential))]
    public class Credential
    {
        /// <summary>
        /// Virtual so that each subclass can pin Kind to its own type. Those overrides ignore any
        /// value assigned.
        /// </summary>
        [DataMember] public virtual CredentialType Kind { get; set; }
        /// <summary>
        /// An Order of zero is left out of the output.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public int Order { get; set; }
        [DataMember(EmitDefaultValue = false)] public int? Id { get; set; }
        [DataMember] public bool Enabled { get; set; }
        [DataMember(EmitDefaultValue = false)] public Dictionary<string, object> Meta { get; set; }
    }
}
