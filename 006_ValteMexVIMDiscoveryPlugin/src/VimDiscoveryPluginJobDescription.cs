namespace ValteMex.VIM.DiscoveryPlugin
{
    using ValteMex.Orion.Core.Models.Discovery;
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;

    /// <summary>
    /// Discovery job description for VIM.
    /// </summary>
    [Serializable]
    [DataContract(Name = "VimDiscoveryPluginJobDescription",
        Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class VimDiscoveryPluginJobDescription : DiscoveryPluginJobDescriptionBase
    {
        /// <summary>
        /// The credential list starts empty so the probe can enumerate it, and TryLogin is false
        /// when no credentials are chosen.
        /// </summary>
        public VimDiscoveryPluginJobDescription()
        {
            SelectedVmWareCredentials = new List<VimCredentials>();
        }

        /// <summary>
        /// Returns if VIM discovery is enabled.
        /// </summary>
        [DataMember]
        public bool IsDiscoveryForVimEnabled { get; set; }

        /// <summary>
        /// Returns list of the <see cref="VimCredentials"/>.
        /// </summary>
        [DataMember]
        public List<VimCredentials> SelectedVmWareCredentials { get; set; }

        /// <summary>
        /// List of the <see cref="VimServiceUri"/> which are the supported WSDLs.
        /// </summary>
        [DataMember]
        public List<VimServiceUri> WebServiceURIs { get; set; }

        /// <summary>
        /// Passed unchanged to VMwareProbe.ProbeConnect as its timeout.
        /// </summary>
        [DataMember]
        public int ProbeTimeout { get; set; }
    }
}
