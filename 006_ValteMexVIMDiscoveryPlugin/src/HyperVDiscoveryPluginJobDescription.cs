/*
 * Job description for Hyper-V discovery; it adds no members to DiscoveryPluginJobDescriptionBase
 * and is serialized under the data contract name and namespace below.
 */
namespace ValteMex.VIM.DiscoveryPlugin
{
    using ValteMex.Orion.Core.Models.Discovery;
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    [DataContract(Name = "HyperVDiscoveryPluginJobDescription",
        Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class HyperVDiscoveryPluginJobDescription : DiscoveryPluginJobDescriptionBase
    {
        public HyperVDiscoveryPluginJobDescription() { }
    }
}
