/*
 * Base type supplying the NodeID shared by every topology entry row.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeTopologyEntry
    {
        public int NodeID { get; set; }
    }
}
