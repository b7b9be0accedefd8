/*
 * A CDP neighbor row for one node. ToString prints NodeID, IfIndex, DeviceId and DevicePort, but
 * leaves out IpAddress and CacheAddressType.
 */
using System;

namespace ValteMex.Orion.Topology.Common.Models
{
    [Serializable]
    public class NodeCiscoCdpEntry : NodeTopologyEntry
    {
        public int IfIndex { get; set; }
        public int CacheAddressType { get; set; }
        public string IpAddress { get; set; }
        public string DeviceId { get; set; }
        public string DevicePort { get; set; }

        public override string ToString()
        {
            return string.Format("NodeID:{0} IfIndex:{1} DeviceID:{2} DevicePort:{3}",
                NodeID,
                IfIndex,
                DeviceId,
                DevicePort);
        }
    }
}
