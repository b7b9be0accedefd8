/*
 * Describes one discovery job: its identity, schedule, hop limit, a scope of subnets, ranges and
 * single addresses with exclusions, and its credentials. KnownType lists the four Credential
 * subclasses so that the Credentials list round-trips as its concrete types.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    [KnownType(typeof(WmiCredential))]
    [KnownType(typeof(SnmpCredential))]
    [KnownType(typeof(SnmpCommunity))]
    [KnownType(typeof(VimCredential))]
    public class TopologyJob
    {
        /// <summary>
        /// Serialized as id, and zero is still written because this member has no EmitDefaultValue
        /// setting.
        /// </summary>
        [DataMember(Name = "id")] public int TopologyJobId { get; set; }
        [DataMember(Name = "name", EmitDefaultValue = false)] public string Name { get; set; }
        [DataMember(Name = "description", EmitDefaultValue = false)] public string Description { get; set; }
        /// <summary>
        /// A HostId of 0 is left out.
        /// </summary>
        [DataMember(Name = "hostId", EmitDefaultValue = false)] public long HostId { get; set; }
        [DataMember(Name = "status", EmitDefaultValue = false)] public string Status { get; set; }
        [DataMember(Name = "schedule", EmitDefaultValue = false)] public TopologySchedule Schedule { get; set; }
        /// <summary>
        /// Nullable options are omitted when null, so a reader can tell unset apart from false or
        /// zero.
        /// </summary>
        [DataMember(Name = "hops", EmitDefaultValue = false)] public int? HopCount { get; set; }
        [DataMember(Name = "ignoreIcmpOnly", EmitDefaultValue = false)] public bool? IgnoreIcmpOnly { get; set; }
        [DataMember(Name = "ignoreBridgeTable", EmitDefaultValue = false)] public bool? IgnoreBridgeTable { get; set; }
        [DataMember(Name = "subnets", EmitDefaultValue = false)] public List<Subnet> Subnets { get; set; }
        [DataMember(Name = "ranges", EmitDefaultValue = false)] public List<IpRange> Ranges { get; set; }
        [DataMember(Name = "ips", EmitDefaultValue = false)] public List<string> Ips { get; set; }
        [DataMember(Name = "exclude", EmitDefaultValue = false)] public List<string> ExcludeIps { get; set; }
        /// <summary>
        /// Always written, so a job with no credentials serializes the list as null instead of
        /// dropping the key.
        /// </summary>
        [DataMember(Name = "credentials")]
        public List<Credential> Credentials { get; set; }
    }
}
