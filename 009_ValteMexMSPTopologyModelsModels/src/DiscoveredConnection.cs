/*
 * A discovered link between a source node and interface and a mapped node and interface.
 * Connections are stored in TopologyResult.Connections, and Clone makes a shallow copy of one.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class DiscoveredConnection
    {
        [DataMember] public int Id { get; set; }
        [DataMember] public int ConnectionType { get; set; }
        [DataMember] public int DataSourceNodeId { get; set; }
        [DataMember] public int? MappedInterfaceId { get; set; }
        /// <summary>
        /// Left out of the output when null.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public string MappedMacAddress { get; set; }
        /// <summary>
        /// A null subnet is omitted. Clone shares the same Subnet instance with the copy instead of
        /// copying it.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public Subnet BaseSubnet { get; set; }
        [DataMember] public int MappedNodeId { get; set; }
        [DataMember] public int PortId { get; set; }
        [DataMember] public int? SourceInterfaceId { get; set; }
        [DataMember] public int SourceNodeId { get; set; }
        [DataMember] public int EtherchannelId { get; set; }
        [DataMember] public string LayerType { get; set; }

        /// <summary>
        /// Copies every field except Id, which stays 0 in the clone. BaseSubnet is copied by
        /// reference, so a change to that subnet made through one object shows through the other.
        /// </summary>
        public DiscoveredConnection Clone()
        {
            return new DiscoveredConnection
            {
                ConnectionType = ConnectionType,
                DataSourceNodeId = DataSourceNodeId, MappedInterfaceId = MappedInterfaceId, MappedMacAddress = MappedMacAddress, MappedNodeId = MappedNodeId,
                PortId = PortId, SourceInterfaceId = SourceInterfaceId, SourceNodeId = SourceNodeId, EtherchannelId = EtherchannelId, BaseSubnet = BaseSubnet, LayerType = LayerType
            };
        }
    }
}
