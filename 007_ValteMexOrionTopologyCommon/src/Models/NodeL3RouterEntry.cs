/*
 * A per-node route row with the same route fields as NodeL3IpRouteEntry but no equality comparer.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeL3RouterEntry:NodeTopologyEntry
    {
        public string IpRouteDest { get; set; }
        public int IpRouteIfIndex { get; set; }
        public int IpRouteType { get; set; }
        public string IpRouteMask { get; set; }
        public string IpRouteNextHop { get; set; }
    }
}
