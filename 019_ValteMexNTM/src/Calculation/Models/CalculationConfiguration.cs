using System.Runtime.Serialization;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.Orion.Topology.Calculation.Models
{
    /// <summary>
    /// Settings of the topology calculation, read with XmlSerializer from the calculation file;
    /// an empty element means the defaults.
    /// </summary>
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class CalculationConfiguration
    {
    }
}
