/*
 * Converts engine data models to the adapter's model types field by field. Each Export overload is
 * chosen by the receiver's type, and ModelExtractor applies them to the rows it reads. The enum
 * overloads map values by name and send anything unlisted to a fallback value: Other, Unclassified
 * or SNMP version 2. Connections are the only case with logic beyond copying, because a subnet is
 * attached only when the source has one.
 */
using System.Linq;
using ValteMex.MSP.Topology.Adapter.Driver;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.NTM.Common.Enums;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.NTM.Data.Models.Discovery;
using ValteMex.Orion.Topology.Common.Models;
using ValteMex.Orion.Core.Models.Credentials;

namespace ValteMex.MSP.Topology.Adapter.Utility
{
    static class ConversionExtensions
    {
        /// <summary>
        /// Copies node fields directly, converting SNMP version, subtype and each role through the
        /// enum overloads below. Roles must be non-null, because Select throws
        /// ArgumentNullException on null.
        /// </summary>
        public static DiscoveredNode Export(this DiscoveredNodeEntry node)
        {
            return new DiscoveredNode
            {
                Id = node.NodeID,
                Ip = node.IP,
                SnmpVersion = node.SnmpVersion.Export(),
                SubType = node.SubType.Export(),
                CredentialId = node.CredentialId,
                HostName = node.HostName,
                Dns = node.DNS,
                SysObjectId = node.SysObjectId,
                Vendor = node.Vendor,
                VendorIcon = node.VendorIcon,
                MachineType = node.MachineType,
                SysDescription = node.SysDescription,
                SysName = node.SysName,
                SysServices = node.SysServices,
                Location = node.Location,
                Contact = node.Contact,
                Roles = node.Roles.Select(x => x.Export()).ToList(),
                SerialNumber = node.SerialNumber,
                ServiceTag = node.ServiceTag
            };
        }

        /// <summary>
        /// Plain one-to-one copy of interface fields, with the node and interface ids renamed.
        /// </summary>
        public static DiscoveredInterface Export(this StoredDiscoveredInterface iface)
        {
            return new DiscoveredInterface
            {
                NodeId = iface.DiscoveredNodeId,
                InterfaceId = iface.DiscoveredInterfaceId,
                InterfaceIndex = iface.InterfaceIndex,
                InterfaceName = iface.InterfaceName,
                InterfaceType = iface.InterfaceType,
                InterfaceSubType = iface.InterfaceSubType,
                InterfaceTypeName = iface.InterfaceTypeName,
                InterfaceTypeDescription = iface.InterfaceTypeDescription,
                OperStatus = iface.OperStatus,
                AdminStatus = iface.AdminStatus,
                PhysicalAddress = iface.PhysicalAddress,
                IfName = iface.IfName,
                InterfaceAlias = iface.InterfaceAlias,
                InterfaceSpeed = iface.InterfaceSpeed,
                InterfaceHighSpeed = iface.InterfaceHighSpeed
            };
        }

        /// <summary>
        /// Copies connection fields and attaches a subnet only when the source carries one.
        /// </summary>
        public static DiscoveredConnection Export(this TopologyConnection entry)
        {
            var connection = new DiscoveredConnection
            {
                Id = entry.Id,
                ConnectionType = entry.ConnectionType,
                DataSourceNodeId = entry.DataSourceNodeID,
                MappedInterfaceId = entry.MappedInterfaceID,
                MappedMacAddress = entry.MappedMacAddress,
                MappedNodeId = entry.MappedNodeID,
                PortId = entry.PortId,
                SourceInterfaceId = entry.SourceInterfaceID,
                SourceNodeId = entry.SourceNodeID,
                EtherchannelId = entry.EtherchannelId,
                LayerType = entry.LayerType
            };

            // Without a base subnet, BaseSubnet keeps the DiscoveredConnection default.
            if (entry.BaseSubnet != null)
            {
                // The mask is converted to a prefix length by TopologyPlan.MaskToCidr, and the
                // subnet IP is copied as is.
                connection.BaseSubnet = new Subnet
                {
                    Address = entry.BaseSubnet.SubnetIP,
                    CIDR = TopologyPlan.MaskToCidr(entry.BaseSubnet.SubnetMask)
                };
            }

            return connection;
        }

        /// <summary>
        /// Agent, Server, VirtualInterface and Workstation map by name; every other subtype becomes
        /// Other.
        /// </summary>
        public static DiscoveredNodeSubType Export(this ValteMex.Orion.Core.Models.Enums.DiscoveredNodeSubType t)
        {
            switch (t)
            {
                case (ValteMex.Orion.Core.Models.Enums.DiscoveredNodeSubType.Agent):
                    return DiscoveredNodeSubType.Agent;
                case (ValteMex.Orion.Core.Models.Enums.DiscoveredNodeSubType.Server):
                    return DiscoveredNodeSubType.Server;
                case (ValteMex.Orion.Core.Models.Enums.DiscoveredNodeSubType.VirtualInterface):
                    return DiscoveredNodeSubType.VirtualInterface;
                case (ValteMex.Orion.Core.Models.Enums.DiscoveredNodeSubType.Workstation):
                    return DiscoveredNodeSubType.Workstation;
                default:
                    return DiscoveredNodeSubType.Other;
            }
        }

        /// <summary>
        /// Roles map by name except VPNGateway, which becomes VPN; any role not listed becomes
        /// Unclassified.
        /// </summary>
        public static DiscoveredRole Export(this NodeRole t)
        {
            switch (t)
            {
                case (NodeRole.Core): return DiscoveredRole.Core;
                case (NodeRole.Router): return DiscoveredRole.Router;
                case (NodeRole.Switch): return DiscoveredRole.Switch;
                case (NodeRole.ToR): return DiscoveredRole.ToR;
                case (NodeRole.Firewall): return DiscoveredRole.Firewall;
                case (NodeRole.LoadBalancerVA): return DiscoveredRole.LoadBalancerVA;
                case (NodeRole.WLC): return DiscoveredRole.WLC;
                case (NodeRole.MPLS): return DiscoveredRole.MPLS;
                case (NodeRole.Printer): return DiscoveredRole.Printer;
                case (NodeRole.RTU): return DiscoveredRole.RTU;
                case (NodeRole.AccessGateway): return DiscoveredRole.AccessGateway;
                case (NodeRole.Cellular): return DiscoveredRole.Cellular;
                case (NodeRole.VPNGateway): return DiscoveredRole.VPN;
                case (NodeRole.Media): return DiscoveredRole.Media;
                case (NodeRole.UPS): return DiscoveredRole.UPS;
                case (NodeRole.Storage): return DiscoveredRole.Storage;
                case (NodeRole.EnergyWise): return DiscoveredRole.EnergyWise;
                case (NodeRole.SAN): return DiscoveredRole.SAN;
                case (NodeRole.ADC): return DiscoveredRole.ADC;
                case (NodeRole.Server): return DiscoveredRole.Server;
                default:
                    return DiscoveredRole.Unclassified;
            }
        }

        /// <summary>
        /// Returns the SNMP version as a plain number, so SNMP3 gives 3.
        /// </summary>
        public static int Export(this SNMPVersion v)
        {
            switch (v)
            {
                case (SNMPVersion.SNMP1): return 1;
                case (SNMPVersion.SNMP2c): return 2;
                case (SNMPVersion.SNMP3): return 3;
            }

            // Any value outside the three listed versions yields 2, the same as SNMP2c.
            return 2;
        }
    }
}
