using System.Runtime.Serialization;
using ValteMex.NTM.Data.Credentials;
using ValteMex.NTM.Pollers;
using ValteMex.Orion.Core.Models.Credentials;
using ValteMex.Orion.Pollers.Framework.SNMP;
using ValteMex.Orion.Pollers.Framework.WMI;
using ValteMex.Orion.Topology.Calculation.Models;
using ValteMex.Orion.Topology.Common;
using ValteMex.Orion.Topology.Common.Discovery.Models;

namespace ValteMex.NTM.BusinessLayer.Models
{
    /// <summary>
    /// The whole configuration of a full topology job: discovery, polling, topology calculation
    /// and logging. It travels as the job's detail configuration (DataContract XML); the known
    /// types are the credentials and global settings its lists hold.
    /// </summary>
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    [KnownType(typeof(SnmpCredentialsV2))]
    [KnownType(typeof(SnmpCredentialsV3))]
    [KnownType(typeof(UsernameCredentials))]
    [KnownType(typeof(SnmpGlobalSettings))]
    [KnownType(typeof(WmiGlobalSettings))]
    public class FullTopologyJobConfiguration
    {
        [DataMember]
        public NTMDiscoveryJobConfiguration DiscoveryPhaseConfiguration { get; set; }

        [DataMember]
        public PollingConfiguration PollingGlobalSettings { get; set; }

        [DataMember]
        public CalculationConfiguration TopologyCalculationSettings { get; set; }

        [DataMember]
        public TopologyLoggingConfiguration TopologyLoggingConfiguration { get; set; }
    }
}
