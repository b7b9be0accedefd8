/*
 * A per-node row with an interface index, MAC address, IP address and type.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeL3Entry : NodeTopologyEntry
    {
        public int IfIndex { get; set; }
        public string MACAddress { get; set; }
        public string IPAddress { get; set; }
        public int Type { get; set; }

    }
}
