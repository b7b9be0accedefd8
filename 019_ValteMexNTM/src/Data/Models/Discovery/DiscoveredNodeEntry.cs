/*
 * Holds one discovered node as the store keeps it: its address, SNMP version, values from the
 * device's SNMP system group, vendor details and the roles given to it.
 */
using System.Collections.Generic;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Enums;
using ValteMex.NTM.Common.Enums;

namespace ValteMex.NTM.Data.Models.Discovery
{
    /// <summary>
    /// A discovered node as the store keeps it.
    /// </summary>
    public class DiscoveredNodeEntry
    {
        public int NodeID { get; set; }
        public string IP { get; set; }
        public SNMPVersion SnmpVersion { get; set; }
        public DiscoveredNodeSubType SubType { get; set; }
        /// <summary>
        /// Nullable, so a node stored without a credential keeps null rather than an ID.
        /// </summary>
        public int? CredentialId { get; set; }
        public string HostName { get; set; }
        public string DNS { get; set; }
        public string SysObjectId { get; set; }
        public string Vendor { get; set; }
        public string VendorIcon { get; set; }
        public string MachineType { get; set; }
        public string SysDescription { get; set; }
        public string SysName { get; set; }
        public int SysServices { get; set; }
        public string Location { get; set; }
        public string Contact { get; set; }
        /// <summary>
        /// NodeRole values; a node may hold several roles, or none when the sequence is empty.
        /// </summary>
        public IEnumerable<NodeRole> Roles { get; set; }
        public string SerialNumber { get; set; }
        public string ServiceTag { get; set; }
    }
}
