/*
 * An interface found on a discovered node, identified by NodeId, InterfaceId and InterfaceIndex
 * and stored in TopologyResult.Interfaces. Members marked EmitDefaultValue = false are left out
 * when zero or null. The index, type, operational and admin status, and both speeds are always
 * written.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class DiscoveredInterface
    {
        /// <summary>
        /// A zero NodeId or InterfaceId is not serialized, so readers must treat a missing key as
        /// 0.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public int NodeId { get; set; }
        [DataMember(EmitDefaultValue = false)] public int InterfaceId { get; set; }
        [DataMember] public int InterfaceIndex { get; set; }
        [DataMember(EmitDefaultValue = false)] public string InterfaceName { get; set; }
        [DataMember] public int InterfaceType { get; set; }
        [DataMember(EmitDefaultValue = false)] public int InterfaceSubType { get; set; }
        [DataMember(EmitDefaultValue = false)] public string InterfaceTypeName { get; set; }
        [DataMember(EmitDefaultValue = false)] public string InterfaceTypeDescription { get; set; }
        [DataMember] public int OperStatus { get; set; }
        [DataMember] public int AdminStatus { get; set; }
        [DataMember(EmitDefaultValue = false)] public string PhysicalAddress { get; set; }
        [DataMember(EmitDefaultValue = false)] public string IfName { get; set; }
        [DataMember(EmitDefaultValue = false)] public string InterfaceAlias { get; set; }
        /// <summary>
        /// Both speeds are written even when zero, unlike most neighbouring fields.
        /// </summary>
        [DataMember] public decimal InterfaceSpeed { get; set; }
        [DataMember] public decimal InterfaceHighSpeed { get; set; }


        /// <summary>
        /// Copies the identity, naming, type, status and address fields, but sets InterfaceSpeed
        /// and InterfaceHighSpeed to 0 instead of copying them. A clone therefore never carries the
        /// source's speed values.
        /// </summary>
        public DiscoveredInterface Clone()
        {
            return new DiscoveredInterface
            {
                NodeId = NodeId, InterfaceId = InterfaceId, InterfaceIndex = InterfaceIndex,
                InterfaceName = InterfaceName, InterfaceType = InterfaceType, InterfaceSubType = InterfaceSubType,
                InterfaceTypeName = InterfaceTypeName, InterfaceTypeDescription = InterfaceTypeDescription,
                OperStatus = OperStatus, AdminStatus = AdminStatus, PhysicalAddress = PhysicalAddress,
                IfName = IfName, InterfaceAlias = InterfaceAlias, InterfaceSpeed = 0, InterfaceHighSpeed = 0
            };
        }
    }
}
