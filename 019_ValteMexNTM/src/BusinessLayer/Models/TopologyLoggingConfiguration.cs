using System.Runtime.Serialization;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.NTM.BusinessLayer.Models
{
    /// <summary>
    /// Logging options of a full topology job; a new instance means the defaults.
    /// </summary>
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class TopologyLoggingConfiguration
    {
    }
}
