using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    /// <summary>
    /// Represents a configuration for discovery.
    /// </summary>
    [DataContract(Namespace = Constants.SerializationNamespace)]
    [System.Obsolete]
    public class DiscoveryConfig : TopologyJob { }
}
