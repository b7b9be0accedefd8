/*
 * A per-node row with a port ID, MAC address, status and an optional VLAN ID.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeL2Connection : NodeTopologyEntry
    {
        public int PortID { get; set; }
        public string MACAddress { get; set; }
        public int Status { get; set; }
        public int? VlanId {get;set;}

    }
}
