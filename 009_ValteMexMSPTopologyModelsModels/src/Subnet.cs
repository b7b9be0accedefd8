/*
 * A network address with its prefix length held as an unsigned CIDR value. It is used in job
 * scopes and in connection subnets.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class Subnet
    {
        [DataMember] public string Address { get; set; }
        [DataMember] public uint CIDR { get; set; }
    }
}
