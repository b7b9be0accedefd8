/*
 * A device found by discovery, with its address, SNMP identity, vendor data, roles and asset
 * identifiers, listed in TopologyResult.Nodes. Every member is omitted from the output when it is
 * null or its type's default, so a sparsely filled node serializes compactly. Clone copies most of
 * these members.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.MSP.Topology.Models.Models
{
    [DataContract(Namespace = Constants.SerializationNamespace)]
    public class DiscoveredNode
    {
        [DataMember(EmitDefaultValue = false)] public int Id { get; set; }
        [DataMember(EmitDefaultValue = false)] public string Ip { get; set; }
        [DataMember(EmitDefaultValue = false)] public int SnmpVersion { get; set; }
        /// <summary>
        /// None, the first enum member, is the default and is therefore never written.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public DiscoveredNodeSubType SubType { get; set; }
        [DataMember(EmitDefaultValue = false)] public int? CredentialId { get; set; }
        [DataMember(EmitDefaultValue = false)] public string HostName { get; set; }
        [DataMember(EmitDefaultValue = false)] public string Dns { get; set; }
        [DataMember(EmitDefaultValue = false)] public string SysObjectId { get; set; }
        [DataMember(EmitDefaultValue = false)] public string Vendor { get; set; }
        [DataMember(EmitDefaultValue = false)] public string VendorIcon { get; set; }
        [DataMember(EmitDefaultValue = false)] public string MachineType { get; set; }
        [DataMember(EmitDefaultValue = false)] public string SysDescription { get; set; }
        [DataMember(EmitDefaultValue = false)] public string SysName { get; set; }
        [DataMember(EmitDefaultValue = false)] public int SysServices { get; set; }
        [DataMember(EmitDefaultValue = false)] public string Location { get; set; }
        [DataMember(EmitDefaultValue = false)] public string Contact { get; set; }
        /// <summary>
        /// A null list is omitted from the output.
        /// </summary>
        [DataMember(EmitDefaultValue = false)] public List<DiscoveredRole> Roles { get; set; }

        // Asset details
        [DataMember(EmitDefaultValue = false)]
        public string SerialNumber { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public string ServiceTag { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public string AssetTag { get; set; }

        /// <summary>
        /// Makes a shallow copy that leaves out Roles, SerialNumber and ServiceTag, so those are
        /// null on the clone. AssetTag and every other member are copied.
        /// </summary>
        public DiscoveredNode Clone()
        {
            return new DiscoveredNode
            {
                Id = Id, Ip = Ip, HostName = HostName, Dns = Dns, SysObjectId = SysObjectId,
                Vendor = Vendor, VendorIcon = VendorIcon, MachineType = MachineType, SysDescription = SysDescription,
                CredentialId = CredentialId, SnmpVersion = SnmpVersion, SysName = SysName, SubType = SubType,
                Location = Location, Contact = Contact, SysServices = SysServices, AssetTag = AssetTag
            };
        }
    }
}
