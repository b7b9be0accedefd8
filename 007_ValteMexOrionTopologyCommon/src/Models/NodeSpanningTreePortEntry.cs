/*
 * A spanning-tree port row for one node: bridge ID, port number, state, enabled flag, and
 * designated root, bridge and port.
 */
namespace ValteMex.Orion.Topology.Common.Models
{
    public class NodeSpanningTreePortEntry : NodeTopologyEntry
    {
        public string BridgeId { get; set; }
        public int Port { get; set; }
        public int PortState { get; set; }
        public bool PortEnable { get; set; }
        public string PortDesignatedRoot { get; set; }
        public string PortDesignatedBridge { get; set; }
        public string PortDesignatedPort { get; set; }

        /// <summary>
        /// The text leaves out NodeID and puts BridgeId last.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Port: {0}, PortState: {1}, PortEnable: {2}, PortDesignatedRoot: {3}, PortDesignatedBridge: {4}, PortDesignatedPort: {5}, BridgeID: {6}",
                Port, PortState, PortEnable, PortDesignatedRoot, PortDesignatedBridge, PortDesignatedPort, BridgeId);
        }
    }
}
