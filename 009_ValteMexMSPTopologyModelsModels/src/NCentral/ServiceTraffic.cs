/*
 * Extends ManagedService with one interface's identity, status and traffic counters. These are
 * serialized under their own names alongside the inherited service fields.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models.NCentral
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class ServiceTraffic : ManagedService
    {
        [DataMember(Name = "ifIndex", EmitDefaultValue = false)] public int IfIndex { get; set; }
        [DataMember(Name = "ifName", EmitDefaultValue = false)] public string IfName { get; set; }
        [DataMember(Name = "ifAlias", EmitDefaultValue = false)] public string InterfaceAlias { get; set; }
        [DataMember(Name = "physicalAddress", EmitDefaultValue = false)] public string PhysicalAddress { get; set; }
        /// <summary>
        /// Nullable epoch values that are always written, as null when unset.
        /// </summary>
        [DataMember(Name = "lastPoll")] public long? LastPollEpoch { get; set; }
        [DataMember(Name = "previousPoll")] public long? PreviousPollEpoch { get; set; }
        /// <summary>
        /// When null, the status values are omitted, unlike the poll times, so readers must allow
        /// these keys to be missing.
        /// </summary>
        [DataMember(Name = "operStatus", EmitDefaultValue = false)] public int? OperStatus { get; set; }
        [DataMember(Name = "adminStatus", EmitDefaultValue = false)] public int? AdminStatus { get; set; }
        /// <summary>
        /// The wire name is InterfaceSpeed, which is PascalCase unlike its neighbours.
        /// </summary>
        [DataMember(Name = "InterfaceSpeed")] public decimal InterfaceSpeed { get; set; }
        [DataMember(Name = "errorsIn")] public int ErrorsIn { get; set; }
        [DataMember(Name = "errorsOut")] public int ErrorsOut { get; set; }
        [DataMember(Name = "discardsIn")] public int DiscardsIn { get; set; }
        [DataMember(Name = "discardsOut")] public int DiscardsOut { get; set; }
        /// <summary>
        /// The decimal rates and double utilizations are always written, zero included.
        /// </summary>
        [DataMember(Name = "bpsIn")] public decimal BpsIn { get; set; }
        [DataMember(Name = "bpsOut")] public decimal BpsOut { get; set; }
        [DataMember(Name = "utilizationIn")] public double UtilizationIn { get; set; }
        [DataMember(Name = "utilizationOut")] public double UtilizationOut { get; set; }
    }
}
