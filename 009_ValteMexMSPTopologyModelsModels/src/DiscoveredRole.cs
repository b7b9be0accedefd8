/*
 * Roles a discovered node can hold, stored as a list in DiscoveredNode.Roles. The members are
 * numbered explicitly from 0 to 37, so each role keeps a fixed integer whatever the order of
 * declaration.
 */
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public enum DiscoveredRole
    {
        /// <summary>
        /// Zero, so an uninitialised role reads as Unspecified.
        /// </summary>
        [EnumMember] Unspecified = 0,
        [EnumMember] RouterWirelessAP = 1,
        [EnumMember] Router = 2,
        [EnumMember] L2L3Switch = 3,
        [EnumMember] Switch = 4,
        [EnumMember] WirelessController = 5,
        [EnumMember] WirelessAP = 6,
        [EnumMember] Firewall = 7,
        [EnumMember] VmWareDataCenter = 8,
        [EnumMember] VmWareHost = 9,
        [EnumMember] VmWareGuest = 10,
        [EnumMember] Server = 11,
        [EnumMember] VoIPPhone = 12,
        [EnumMember] Printer = 13,
        [EnumMember] EnergyWiseDevice = 14,
        [EnumMember] SNMPNode = 15,
        [EnumMember] WMINode = 16,
        [EnumMember] ICMPNode = 17,
        [EnumMember] Shadow = 18,
        [EnumMember] HyperVHost = 19,
        [EnumMember] HyperVGuest = 20,
        [EnumMember] NetworkSegment = 21,
        [EnumMember] Core = 22,
        [EnumMember] ToR = 23,
        [EnumMember] LoadBalancerVA = 24,
        /// <summary>
        /// WLC and WirelessController are separate members with different values (25 and 5), as are
        /// EnergyWise and EnergyWiseDevice (34 and 14). A check against one member of either pair
        /// does not match the other.
        /// </summary>
        [EnumMember] WLC = 25,
        [EnumMember] MPLS = 26,
        [EnumMember] RTU = 27,
        [EnumMember] AccessGateway = 28,
        [EnumMember] Cellular = 29,
        [EnumMember] VPN = 30,
        [EnumMember] Media = 31,
        [EnumMember] UPS = 32,
        [EnumMember] Storage = 33,
        [EnumMember] EnergyWise = 34,
        [EnumMember] SAN = 35,
        [EnumMember] ADC = 36,
        [EnumMember] Unclassified = 37
    }
}
