using System;
using System.Runtime.Serialization;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.Orion.Pollers.Framework.WMI
{
    /// <summary>
    /// Settings for every WMI poll of a job; a new instance means the defaults.
    /// </summary>
    [Serializable]
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class WmiGlobalSettings : GlobalSettingsBase
    {
    }
}
