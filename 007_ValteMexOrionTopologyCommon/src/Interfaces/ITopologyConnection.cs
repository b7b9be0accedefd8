using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Topology.Common.Enums.Merging;

namespace ValteMex.Orion.Topology.Common.Interfaces
{
    /// <summary>
    /// One discovered link between a source node and a mapped node, with optional interfaces on
    /// either end.
    /// </summary>
    public interface ITopologyConnection
    {
        /// <summary>
        /// Identifier of node, which is data source as merging creates new connections based on existing ones
        /// </summary>
        int DataSourceNodeID { get; set; }

        /// <summary>
        /// Id of source of connection
        /// </summary>
        int SourceNodeID { get; set; }

        /// <summary>
        /// Id of connected interface of the SourceNodeID
        /// </summary>
        int? SourceInterfaceID { get; set; }

        /// <summary>
        /// Id of node, which has been mapped to SourceNode by MAC address
        /// </summary>
        int MappedNodeID { get; set; }

        /// <summary>
        /// Id of connected interface of the MappedNodeId
        /// </summary>
        int? MappedInterfaceID { get; set; }

        /// <summary>
        /// Origin of connection, L2 or L3, used for topology view
        /// </summary>
        string Origin { get; set; }

        /// <summary>
        /// Count of the same connections
        /// </summary>
        int Count { get; }

        /// <summary>
        /// Identifier of DiscoveryProfile of connection, which is equals to Identifier of PluginJob
        /// </summary>
        int DiscoveryProfileID { get; set; }

        /// <summary>
        /// Source Node type name
        /// </summary>
        string SrcType { get; set; }

        /// <summary>
        /// Destination node type name
        /// </summary>
        string DestType { get; set; }

        /// <summary>
        /// A free string, separate from the integer ConnectionType below.
        /// </summary>
        string LayerType { get; set; }

        #region Unique Identifier

        /// <summary>
        /// Unique identifier of the connection.
        /// </summary>
        int Id { get; set; }

        #endregion

        #region old fields

        /// <summary>
        /// Integer code, kept alongside the newer string fields.
        /// </summary>
        int ConnectionType { get; set; }

        string MappedMacAddress { get; set; }

        /// <summary>
        /// Subnet comes from the core discovery models.
        /// </summary>
        Subnet BaseSubnet { get; set; }

        int PortId { get; set; }

        int EtherchannelId { get; set; }

        #endregion 

    }
}
