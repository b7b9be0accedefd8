/*
 * Describes one connection and the protocol type that reported it. The endpoint entity names are
 * derived from whether interface IDs are present rather than stored. Count and ToString follow the
 * same rules as in TopologyConnection.
 */
using ValteMex.Orion.Topology.Common.Helpers;

namespace ValteMex.Orion.Topology.Common.Models
{
    /// <summary>
    /// Each member other than None is a single distinct bit.
    /// </summary>
    public enum TopologyDataConnectionType
    {
        None = 0x00,
        Lldp = 0x01,
        Cdp = 0x02,
        DynamicOspf = 0x04,
        Stp = 0x08,
        StaticRoute = 0x10,
        ValteMexTopologyFile = 0x20,
        Location = 0x80,
        ArpL2L3 = 0x200,
        SnmpTrap = 0x800,
        EventLogTraffic = 0x1000,
    }

    public class TopologyData
    {
        /// <summary>
        /// True only for Cdp and Lldp. The switch matches exact values, so a combined value such as
        /// Cdp | Stp (0x0A) returns false.
        /// </summary>
        public static bool ConnectionTypePriority(TopologyDataConnectionType topologyConnectionType)
        {
            switch (topologyConnectionType)
            {
                case TopologyDataConnectionType.Cdp:
                case TopologyDataConnectionType.Lldp:
                    return true;
                default:
                    return false;
            }
        }

        public int DiscoveryProfileID { get; set; }
        public int SourceNodeID { get; set; }
        public int PortId { get; set; }
        public int? SourceInterfaceID { get; set; }
        public int MappedNodeID { get; set; }
        public int? MappedInterfaceID { get; set; }
        public string MappedMacAddress { get; set; }

        /// <summary>
        /// A source interface ID switches the entity name from Orion.Nodes to Orion.NPM.Interfaces;
        /// DestType does the same for the mapped end.
        /// </summary>
        public string SrcType
        {
            get { return SourceInterfaceID.HasValue ? "Orion.NPM.Interfaces" : "Orion.Nodes"; }
        }

        public string DestType
        {
            get { return MappedInterfaceID.HasValue ? "Orion.NPM.Interfaces" : "Orion.Nodes"; }
        }

        public int DataSourceNodeID { get; set; }
        public TopologyDataConnectionType ConnectionType { get; set; }
        public bool Sticky { get; set; }
        /// <summary>
        /// Two node IDs always count, plus one for each interface ID present.
        /// </summary>
        public int Count
        {
            get
            {
                int itemCount = 2;
                if (SourceInterfaceID.HasValue)
                {
                    itemCount++;
                }
                if (MappedInterfaceID.HasValue)
                {
                    itemCount++;
                }
                return itemCount;
            }
        }

        public override string ToString()
        {
            return string.Format("{0,6:000000} {1,6:000000} {2,10:0000000000} {3,6:000000} {4,6:000000} {5}",
            SourceNodeID, SourceInterfaceID, PortId, MappedInterfaceID, MappedNodeID, MappedMacAddress);
        }
    }
}
