/*
 * A per-node LLDP row keyed by local port number, carrying the remote port ID, description, system
 * name, IP address and interface index.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeLldpEntry : NodeTopologyEntry
    {
        public int LocalPortNumber { get; set; }
        public string RemotePortId { get; set; }
        public string RemotePortDescription { get; set; }
        public string RemoteSystemName { get; set; }
        public  string RemoteIpAddress { get; set; }
        public int RemoteIfIndex { get; set; }
    }
}
