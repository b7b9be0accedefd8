/*
 * When a job runs, given as a pattern string and a one-time flag. The flag is omitted when false.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class TopologySchedule
    {
        [DataMember(EmitDefaultValue = false)] public bool IsOneTimeJob { get; set; }
        [DataMember] public string Pattern { get; set; }
    }
}
