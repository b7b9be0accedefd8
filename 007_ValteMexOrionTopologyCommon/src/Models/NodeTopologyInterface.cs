/*
 * An interface row joining a node's ID and system name with interface identifiers, names, type,
 * physical address and connection count; it is plain data apart from ToString.
 */
namespace ValteMex.Orion.Topology.Common.Models
{
    public class NodeTopologyInterface : Interfaces.INodeTopologyInterface
    {
        public int NodeID { get; set; }
        public string SysName { get; set; }
        public int InterfaceID { get; set; }
        public int PortID { get; set; }
        public int InterfaceIndex { get; set; }
        public string InterfaceName { get; set; }
        public string IfName { get; set; }
        public string InterfaceAlias { get; set; }
        public int InterfaceType { get; set; }
        public string PhysicalAddress { get; set; }
        public int ConnectionCount { get; set; }

        /// <summary>
        /// Index and PortID print as index/port, for example 3/12. Null names print empty and leave
        /// double spaces.
        /// </summary>
        public override string ToString()
        {
            return string.Format("I:{0} {1} {2} {3} {4}/{5} {6}", InterfaceID, IfName,
                InterfaceName, InterfaceAlias, InterfaceIndex, PortID, PhysicalAddress);
        }
    }
}
