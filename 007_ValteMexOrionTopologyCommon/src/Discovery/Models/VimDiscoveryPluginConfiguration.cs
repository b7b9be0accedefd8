/*
 * Serializable settings for probing virtualization hosts, nested in the discovery job
 * configuration and sharing its contract namespace.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.SharedCredentials;

namespace ValteMex.Orion.Topology.Common.Discovery.Models
{
    [DataContract(Name="VimDiscoveryPluginConfiguration", Namespace="http://www.valtemex.com/NTM/DataContract/2012/03")]
	public class VimDiscoveryPluginConfiguration
	{
        /// <summary>
        /// As with the job configuration, these defaults are skipped when DataContractSerializer
        /// deserializes an instance.
        /// </summary>
        public VimDiscoveryPluginConfiguration()
        {
            ProbeTimeout = 30000;
            // The default list holds one URI template with a {0} format item, and its Id stays 0.
            SelectedUris = new List<ServiceUri>
                               {
                                   new ServiceUri {Uri = "https://{0}/sdk"}
                               };
            SelectedCredentials = new List<Credential>();
        }

            [DataMember(Name = "ProbeTimeout")]
			public int ProbeTimeout { get; set; }
            [DataMember(Name = "SelectedUris")]
            public IList<ServiceUri> SelectedUris { get; set; }
            [DataMember(IsRequired = false, Name = "SelectedCredentials")]
			public List<Credential> SelectedCredentials { get; set; }
	}
}
