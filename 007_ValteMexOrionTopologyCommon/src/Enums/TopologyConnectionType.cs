/*
 * Kinds of topology connection, exposed over WCF as NtmTopologyConnectionType; the numbering
 * starts at 1, so the default value 0 matches no named member.
 */
using System.Runtime.Serialization;

namespace ValteMex.Orion.Topology.Common.Enums
{
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace, Name = "NtmTopologyConnectionType")]
    public enum TopologyConnectionType
    {
        [EnumMember]
        Layer2 = 1,
        [EnumMember]
        Layer3 = 2,
        [EnumMember]
        Virtualization = 3,
        [EnumMember]
        SegmentMembership = 4,
        [EnumMember]
        CustomConnection = 5,
        [EnumMember]
        Etherchannel = 6
    }
}
