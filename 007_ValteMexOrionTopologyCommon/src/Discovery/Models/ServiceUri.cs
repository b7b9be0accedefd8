using System.Runtime.Serialization;

namespace ValteMex.Orion.Topology.Common.Discovery.Models
{
    /// <summary>
    /// The contract name is set explicitly, so the wire name stays "ServiceUri"
    /// whatever the class is called.
    /// </summary>
    [DataContract(Name="ServiceUri", Namespace="http://www.valtemex.com/NTM/DataContract/2012/03")]
	public class ServiceUri
	{
        /// <summary>
        /// Defaults to zero; the default entry built in VimDiscoveryPluginConfiguration never sets
        /// it.
        /// </summary>
        [DataMember(Name = "Id")]
        public long Id { get; set; }
		[DataMember(Name = "Uri")]
        public string Uri { get; set; }
	}
}
