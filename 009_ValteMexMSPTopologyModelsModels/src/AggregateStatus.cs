/*
 * Lists the aggregate health levels reported for managed nodes and services. Each member is
 * serialized by its member name.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum AggregateStatus
    {
        [EnumMember]
        Unknown = 0,
        [EnumMember]
        Up = 1,
        [EnumMember]
        Informational = 2,
        [EnumMember]
        Warning = 3,
        [EnumMember]
        Down = 4,
        [EnumMember]
        Critical = 5,
    }
}
