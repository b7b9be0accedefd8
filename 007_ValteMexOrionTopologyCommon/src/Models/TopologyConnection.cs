/*
 * Data-only ITopologyConnection that ties a source node, and optionally its interface, to a mapped
 * node or interface. It also carries profile, layer, link, origin, MAC and subnet details.
 */
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Topology.Common.Interfaces;

namespace ValteMex.Orion.Topology.Common.Models
{
     public class TopologyConnection : ITopologyConnection
     {
        public int DiscoveryProfileID { get; set; }
        public int SourceNodeID { get; set; }
        public int? SourceInterfaceID { get; set; }
        public int MappedNodeID { get; set; }
        public int? MappedInterfaceID { get; set; }
        public string SrcType { get; set; }
        public string DestType { get; set; }
        public int DataSourceNodeID { get; set; }
        public string LayerType { get; set; }
        public string LinkType { get; set; }
        public string Origin { get; set; }
        public int Id { get; set; }
        public int ConnectionType { get; set; }
        public string MappedMacAddress { get; set; }
        public Subnet BaseSubnet { get; set; }
        public int PortId { get; set; }
        public int EtherchannelId { get; set; }
        /// <summary>
        /// Counts the set endpoint IDs. Both node IDs always count, and each present interface ID
        /// adds one, giving 2 to 4.
        /// </summary>
        public int Count
        {
            get
            {
                int itemCount = 2;
                if (SourceInterfaceID.HasValue)
                {
                    itemCount++;
                }
                if (MappedInterfaceID.HasValue)
                {
                    itemCount++;
                }
                return itemCount;
            }
        }

         public override string ToString()
         {
             // Prints zero-padded fixed-width columns: SourceNodeID 42 prints as 000042, while a
             // null interface ID prints as six spaces.
             return string.Format("{0,6:000000} {1,6:000000} {2,10:0000000000} {3,6:000000} {4,6:000000} {5}",
             SourceNodeID, SourceInterfaceID, PortId, MappedInterfaceID, MappedNodeID, MappedMacAddress);
         }
     }
}
