/*
 * One start and end address pair in TopologyJob.Ranges. Both strings are always serialized.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class IpRange
    {
        [DataMember] public string Start { get; set; }

        [DataMember] public string End { get; set; }
    }
}
