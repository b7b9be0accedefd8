/*
 * Output of a discovery run: node, interface and connection lists, each always written, null
 * included.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class TopologyResult
    {
        [DataMember] public List<DiscoveredNode> Nodes { get; set; }
        [DataMember] public List<DiscoveredInterface> Interfaces { get; set; }
        [DataMember] public List<DiscoveredConnection> Connections { get; set; }
    }
}
