/*
 * A service on a customer device, with its display data and aggregate health. It is the base of
 * ServiceTraffic, which adds interface traffic figures, and all of its members are always written.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models.NCentral
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class ManagedService
    {
        [DataMember(Name = "customerId")] public int CustomerId { get; set; }
        [DataMember(Name = "deviceId")] public int DeviceId { get; set; }
        [DataMember(Name = "serviceId")] public int ServiceId { get; set; }
        [DataMember(Name = "displayName")] public string DisplayName { get; set; }
        [DataMember(Name = "displayUri")] public string DisplayUri { get; set; }
        [DataMember(Name = "aggregatedState")] public AggregateStatus AggregatedState { get; set; }
    }
}
