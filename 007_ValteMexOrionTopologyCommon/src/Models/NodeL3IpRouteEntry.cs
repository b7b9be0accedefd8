/*
 * A route table row for one node. The nested equality comparer lets route lists be deduplicated or
 * looked up by value, for example through Distinct or a HashSet.
 */
using System;
using System.Collections.Generic;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeL3IpRouteEntry : NodeTopologyEntry
    {
        public string IpRouteDest { get; set; }
        public int IpRouteIfIndex { get; set; }
        public int IpRouteType { get; set; }
        public string IpRouteMask { get; set; }
        public string IpRouteNextHop { get; set; }

        public class Comparer : IEqualityComparer<NodeL3IpRouteEntry>
        {
            /// <summary>
            /// Two rows are equal when all five route fields and NodeID match. Equal references,
            /// including two nulls, are equal.
            /// </summary>
            public bool Equals(NodeL3IpRouteEntry x, NodeL3IpRouteEntry y)
            {
                if (ReferenceEquals(x, y)) return true;
                if (x == null || y == null) return false;

                return x.IpRouteDest == y.IpRouteDest
                       && x.IpRouteIfIndex == y.IpRouteIfIndex
                       && x.IpRouteMask == y.IpRouteMask
                       && x.IpRouteNextHop == y.IpRouteNextHop
                       && x.IpRouteType == y.IpRouteType
                       && x.NodeID == y.NodeID;
            }

            /// <summary>
            /// NodeID is left out of the hash, so rows that differ only by node collide, but Equals
            /// still tells them apart. XOR lets values cancel: IfIndex 3 with Type 4 hashes the
            /// same as IfIndex 4 with Type 3.
            /// </summary>
            public int GetHashCode(NodeL3IpRouteEntry entry)
            {
                if (entry == null)
                    return 0;

                int hashIpRouteDest = entry.IpRouteDest == null ? 0 : entry.IpRouteDest.GetHashCode();
                int hashIpRouteIfIndex = entry.IpRouteIfIndex.GetHashCode();
                int hashIpRouteType = entry.IpRouteType.GetHashCode();
                int hashIpRouteMask = entry.IpRouteMask == null ? 0 : entry.IpRouteMask.GetHashCode();
                int hashIpRouteNextHop = entry.IpRouteNextHop == null ? 0 : entry.IpRouteNextHop.GetHashCode();

                return hashIpRouteDest ^ hashIpRouteIfIndex ^ hashIpRouteType ^ hashIpRouteMask ^ hashIpRouteNextHop;
            }
        }
    }

}
