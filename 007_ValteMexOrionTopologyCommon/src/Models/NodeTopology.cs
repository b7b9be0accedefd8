/*
 * A node's ID, system name, IP address and subtype; plain data.
 */
namespace ValteMex.Orion.Topology.Common.Models
{
    public class NodeTopology
    {
        public int NodeID { get; set; }
        public string SysName { get; set; }
        public string IP_Address { get; set; }
        public string ObjectSubType { get; set; }
    }
}
