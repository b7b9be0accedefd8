/*
 * Links a discovered node, by id, to a customer device, adding display data, aggregate health and
 * asset details.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models.NCentral
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class ManagedNodeDetails
    {
        /// <summary>
        /// Written under the name nodeId, although the property is called DiscoveredNodeId.
        /// </summary>
        [DataMember(Name = "nodeId")] public int DiscoveredNodeId { get; set; }
        [DataMember(Name = "customerId")] public int CustomerId { get; set; }
        [DataMember(Name = "deviceId")] public int DeviceId { get; set; }
        [DataMember(Name = "displayName")] public string DisplayName { get; set; }
        [DataMember(Name = "displayUri")] public string DisplayUri { get; set; }
        [DataMember(Name = "deviceClassId")] public int DeviceClassId { get; set; }
        [DataMember(Name = "aggregatedState")] public AggregateStatus AggregatedState { get; set; }
        /// <summary>
        /// Every member here is always written, so a null list serializes as null.
        /// </summary>
        [DataMember(Name = "assetDetails")] public List<AssetDetail> AssetDetails { get; set; }
    }
}
