/*
 * How a discovered node was reached or what kind of host it is. The members have implicit values
 * from None = 0 to Other = 8, so inserting a member shifts the numbers of all members after it.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum DiscoveredNodeSubType
    {
        [EnumMember]
        None,
        [EnumMember]
        SNMP,
        [EnumMember]
        ICMP,
        [EnumMember]
        WMI,
        [EnumMember]
        Agent,
        [EnumMember]
        Server,
        [EnumMember]
        VirtualInterface,
        [EnumMember]
        Workstation,
        [EnumMember]
        Other
    }
}
