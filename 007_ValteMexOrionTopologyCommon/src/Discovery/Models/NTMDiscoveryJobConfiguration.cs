/*
 * Serializable settings for a network discovery job, written under a fixed data contract name and
 * namespace so the wire form does not follow the CLR names. The constructor fills every list and
 * the VIM sub-configuration, so a freshly constructed instance has no null collections, and it
 * turns on automatic saving and automatic merging.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Topology.Common.Enums.Merging;

namespace ValteMex.Orion.Topology.Common.Discovery.Models
{
    [DataContract(Name="NTMDiscoveryJobConfiguration", Namespace="http://www.valtemex.com/NTM/DataContract/2012/03")]
	public class NTMDiscoveryJobConfiguration
	{
        /// <summary>
        /// DataContractSerializer creates objects without running constructors, so these defaults
        /// only apply to instances built in code; a deserialized instance that lacks a member keeps
        /// null or zero there.
        /// </summary>
        public NTMDiscoveryJobConfiguration()
        {
            IPAddresses = new List<string>();
            IPRanges = new List<IpAddressRange>();
            ValidCredentials = new List<Credential>();
            VIMConfiguration = new VimDiscoveryPluginConfiguration();
            HostNames = new List<string>();
            Subnets = new List<Subnet>();
            // The enum is stored as an int so the contract carries a plain number; here that is 1,
            // Automatically.
            DiscoverySavingMode = (int)Enums.Merging.DiscoverySavingMode.Automatically;
            AutoMergingWithoutFilter = true;
            DoNotScanIPs = new List<string>();
        }
            [DataMember(Name = "IPRanges")]
			public List<IpAddressRange> IPRanges { get; set; }
            [DataMember(Name = "Subnets")]
            public List<Subnet> Subnets { get; set; }
            [DataMember(Name = "HostNames")]
            public List<string> HostNames { get; set; }
            [DataMember(Name = "IPAddresses")]
            public List<string> IPAddresses { get; set; }
            [DataMember(Name = "DoNotScanIPs")]
            public List<string> DoNotScanIPs { get; set; }
            [DataMember(IsRequired = false, Name = "ValidCredentials")]
            public List<Credential> ValidCredentials { get; set; }
            [DataMember(Name = "VIMConfiguration")]
            public VimDiscoveryPluginConfiguration VIMConfiguration { get; set; }
            [DataMember(Name = "HopCount")]
            public int HopCount { get; set; }
            [DataMember(Name = "DisableICMP")]
            public bool DisableICMP { get; set; }
            [DataMember(Name = "Name")]
            public string Name { get; set; }
            [DataMember(Name = "DiscoverySavingMode")]
            public int DiscoverySavingMode { get; set; }
            /// <summary>
            /// With no Name given, this member is serialized under its property name.
            /// </summary>
            [DataMember]
            public bool AutoMergingWithoutFilter { get; set; }
            
	}
}
