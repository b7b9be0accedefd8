/*
 * Holds the interface-table values of one discovered interface: its index, status and type codes,
 * names, physical address and speeds.
 */
namespace ValteMex.NTM.Data.Models.Discovery
{
    /// <summary>
    /// A discovered interface as the store keeps it, tied to its node by DiscoveredNodeId.
    /// </summary>
    public class StoredDiscoveredInterface
    {
        public int DiscoveredNodeId { get; set; }
        public int DiscoveredInterfaceId { get; set; }
        public int InterfaceIndex { get; set; }
        public string InterfaceName { get; set; }
        public int InterfaceType { get; set; }
        public int InterfaceSubType { get; set; }
        public string InterfaceTypeName { get; set; }
        public string InterfaceTypeDescription { get; set; }
        public int OperStatus { get; set; }
        public int AdminStatus { get; set; }
        public string PhysicalAddress { get; set; }
        public string IfName { get; set; }
        public string InterfaceAlias { get; set; }
        /// <summary>
        /// Both speeds are decimal so large values fit; this type keeps them side by side and
        /// derives neither from the other.
        /// </summary>
        public decimal InterfaceSpeed { get; set; }
        public decimal InterfaceHighSpeed { get; set; }
    }
}
