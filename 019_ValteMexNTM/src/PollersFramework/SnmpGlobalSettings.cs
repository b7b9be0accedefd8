using System;
using System.Runtime.Serialization;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.Orion.Pollers.Framework.SNMP
{
    /// <summary>
    /// Settings for every SNMP poll of a job; a new instance means the defaults.
    /// </summary>
    [Serializable]
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class SnmpGlobalSettings : GlobalSettingsBase
    {
    }
}
