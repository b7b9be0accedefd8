using System.Collections.Generic;
using System.Runtime.Serialization;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.NTM.Pollers
{
    /// <summary>
    /// The global poller settings and the names of the polling planners a job runs.
    /// </summary>
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class PollingConfiguration
    {
        [DataMember]
        public List<GlobalSettingsBase> GlobalSettings { get; set; }

        [DataMember]
        public List<string> PollingPlanners { get; set; }
    }
}
