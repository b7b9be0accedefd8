// Stand-in for the NTM discovery and topology engine's full topology job. It does not poll a real
// network: the devices come from a network description file (the setting "NtmNetworkDescription",
// default network.xml beside this assembly), and a device is found when the job's addresses,
// subnets or ranges cover it, it is not excluded, and it answers to one of the job's credentials.
// Roles come from the role file, and nodes, interfaces and connections go into a new store file.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml;
using System.Xml.Linq;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Streaming;
using ValteMex.NTM.BusinessLayer.Models;
using ValteMex.NTM.Common;
using ValteMex.NTM.Common.Enums;
using ValteMex.NTM.Data;
using ValteMex.NTM.Data.Credentials;
using ValteMex.NTM.Data.DAL.Discovery;
using ValteMex.NTM.Data.DAL.Topology;
using ValteMex.NTM.Data.Models.Discovery;
using ValteMex.NTM.Data.Storages;
using SNMPVersion = ValteMex.Orion.Core.Common.Models.SNMPVersion;
using ValteMex.Orion.Core.Models.Credentials;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.Models.Enums;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Topology.Common.Discovery.Models;
using ValteMex.Orion.Topology.Common.Models;

namespace ValteMex.NTM.BusinessLayer.Jobs
{
    public class FullTopologyJob
    {
        public void Execute(IJobExecutionHost host)
        {
            var description = host.GetHostService<IJobDescriptionService>().JobDescription;
            var progress = host.GetHostService<IJobProgressService>();
            FullTopologyJobConfiguration config;
            using (var reader = XmlReader.Create(new StringReader(description.JobDetailConfiguration)))
            {
                config = (FullTopologyJobConfiguration)new DataContractSerializer(typeof(FullTopologyJobConfiguration)).ReadObject(reader);
            }
            var discovery = config.DiscoveryPhaseConfiguration;

            var networkFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Setting("NtmNetworkDescription") ?? "network.xml");
            progress.UpdateProgress("Discovery: reading the network description " + networkFile);
            var roleRules = File.ReadAllLines(ConfigsLocationHolder.RoleConfigFilePath)
                .Select(x => x.Trim()).Where(x => x.Length > 0 && !x.StartsWith("#"))
                .Select(x => x.Split(new[] { ' ', '\t' }, 3, StringSplitOptions.RemoveEmptyEntries)).ToList();

            var nodes = new List<DiscoveredNodeEntry>();
            var interfaces = new List<StoredDiscoveredInterface>();
            var devices = new Dictionary<int, XElement>();
            foreach (var device in XDocument.Load(networkFile).Root.Elements("device"))
            {
                var ip = IPAddress.Parse((string)device.Attribute("ip"));
                if (!Covers(discovery, ip))
                {
                    continue;
                }
                if (discovery.DoNotScanIPs != null && discovery.DoNotScanIPs.Any(x => IPAddress.TryParse(x, out var excluded) && excluded.Equals(ip)))
                {
                    progress.UpdateProgress($"Discovery: {ip} is excluded");
                    continue;
                }

                SNMPVersion version = 0;
                var credential = (discovery.ValidCredentials ?? new List<Credential>()).FirstOrDefault(x => Answers(device, x, out version));
                if (credential == null)
                {
                    progress.UpdateProgress($"Discovery: {ip} answers to none of the credentials");
                    continue;
                }
                progress.UpdateProgress($"Discovery: {ip} answers to credential {credential.ID} ({credential.GetType().Name})");

                var node = new DiscoveredNodeEntry
                {
                    NodeID = nodes.Count + 1,
                    IP = ip.ToString(),
                    SnmpVersion = version,
                    SubType = device.Attribute("subType") == null ? DiscoveredNodeSubType.None : (DiscoveredNodeSubType)Enum.Parse(typeof(DiscoveredNodeSubType), (string)device.Attribute("subType")),
                    CredentialId = credential.ID,
                    HostName = (string)device.Attribute("hostName"),
                    DNS = (string)device.Attribute("dns"),
                    SysObjectId = (string)device.Attribute("sysObjectId"),
                    Vendor = (string)device.Attribute("vendor"),
                    VendorIcon = (string)device.Attribute("vendorIcon"),
                    MachineType = (string)device.Attribute("machineType"),
                    SysDescription = (string)device.Attribute("sysDescription"),
                    SysName = (string)device.Attribute("sysName"),
                    SysServices = (int?)device.Attribute("sysServices") ?? 0,
                    Location = (string)device.Attribute("location"),
                    Contact = (string)device.Attribute("contact"),
                    SerialNumber = (string)device.Attribute("serialNumber"),
                    ServiceTag = (string)device.Attribute("serviceTag")
                };
                node.Roles = roleRules
                    .Where(x => x.Length == 3 && ((typeof(DiscoveredNodeEntry).GetProperty(x[1])?.GetValue(node) as string) ?? "").IndexOf(x[2], StringComparison.OrdinalIgnoreCase) >= 0)
                    .Select(x => (NodeRole)Enum.Parse(typeof(NodeRole), x[0])).Distinct().ToList();
                nodes.Add(node);
                devices.Add(node.NodeID, device);

                foreach (var iface in device.Elements("interface"))
                {
                    interfaces.Add(new StoredDiscoveredInterface
                    {
                        DiscoveredNodeId = node.NodeID,
                        DiscoveredInterfaceId = interfaces.Count + 1,
                        InterfaceIndex = (int)iface.Attribute("index"),
                        InterfaceName = (string)iface.Attribute("name"),
                        InterfaceType = (int?)iface.Attribute("type") ?? 1,
                        InterfaceSubType = (int?)iface.Attribute("subType") ?? 0,
                        InterfaceTypeName = (string)iface.Attribute("typeName"),
                        InterfaceTypeDescription = (string)iface.Attribute("typeDescription"),
                        OperStatus = (int?)iface.Attribute("oper") ?? 1,
                        AdminStatus = (int?)iface.Attribute("admin") ?? 1,
                        PhysicalAddress = (string)iface.Attribute("mac"),
                        IfName = (string)iface.Attribute("ifName"),
                        InterfaceAlias = (string)iface.Attribute("alias"),
                        InterfaceSpeed = (decimal?)iface.Attribute("speed") ?? 0,
                        InterfaceHighSpeed = (decimal?)iface.Attribute("highSpeed") ?? 0
                    });
                }
            }
            progress.UpdateProgress($"Discovery: {nodes.Count} nodes, {interfaces.Count} interfaces");

            var connections = new List<TopologyConnection>();
            foreach (var source in nodes)
            {
                foreach (var link in devices[source.NodeID].Elements("link"))
                {
                    var mapped = nodes.FirstOrDefault(x => x.IP == IPAddress.Parse((string)link.Attribute("to")).ToString());
                    if (mapped == null)
                    {
                        continue;
                    }
                    var sourceIndex = (int)link.Attribute("interface");
                    var mappedIndex = (int?)link.Attribute("toInterface");
                    var sourceInterface = interfaces.FirstOrDefault(x => x.DiscoveredNodeId == source.NodeID && x.InterfaceIndex == sourceIndex);
                    var mappedInterface = interfaces.FirstOrDefault(x => x.DiscoveredNodeId == mapped.NodeID && x.InterfaceIndex == mappedIndex);
                    var subnet = SharedSubnet(devices[source.NodeID], sourceIndex, devices[mapped.NodeID], mappedIndex);
                    connections.Add(new TopologyConnection
                    {
                        Id = connections.Count + 1,
                        ConnectionType = (int)(TopologyDataConnectionType)Enum.Parse(typeof(TopologyDataConnectionType), (string)link.Attribute("source") ?? "Lldp"),
                        DataSourceNodeID = source.NodeID,
                        SourceNodeID = source.NodeID,
                        SourceInterfaceID = sourceInterface?.DiscoveredInterfaceId,
                        MappedNodeID = mapped.NodeID,
                        MappedInterfaceID = mappedInterface?.DiscoveredInterfaceId,
                        MappedMacAddress = mappedInterface?.PhysicalAddress,
                        PortId = sourceIndex,
                        EtherchannelId = (int?)link.Attribute("etherchannel") ?? 0,
                        LayerType = subnet == null ? "L2" : "L3",
                        BaseSubnet = subnet
                    });
                }
            }
            progress.UpdateProgress($"Topology: {connections.Count} connections");

            var folder = Setting("MapfilesStorage") ?? Path.GetTempPath();
            // The store gets the .sdf extension of a SQL Server Compact file, but the
            // SqlCeConnectionProvider shown above writes it as an unencrypted SQLite database. So
            // SQL Server Compact cannot open it, and the empty password passed on the next line
            // changes nothing, whereas SQL Server Compact would use a password to encrypt the
            // file.
            var path = Path.Combine(folder, $"topology-{Guid.NewGuid():N}.sdf");
            using (var provider = new SqlCeConnectionProvider(path, Setting("DBScriptLocation"), () => ""))
            {
                var storage = new DefaultStorage(provider);
                var nodeAccessor = new DiscoveredNodesDataAccessor(storage);
                var interfaceAccessor = new DiscoveredInterfacesDataAccessor(storage);
                var connectionAccessor = new ConnectionsDataAccessor(storage);
                nodes.ForEach(nodeAccessor.Add);
                interfaces.ForEach(interfaceAccessor.Add);
                connections.ForEach(connectionAccessor.Add);
            }
            progress.UpdateProgress("Stored the results in " + path);

            using (var stream = host.GetHostService<IJobResultStorage>().CreateStream("FullTopologyJobResult"))
            {
                new BinaryFormatter().Serialize(stream, new FullTopologyJobResult { FullPath = path });
            }
        }

        /// <summary>
        /// A setting of the job's process: the host's in-memory value first, then app.config.
        /// </summary>
        private static string Setting(string key)
        {
            return AppDomain.CurrentDomain.GetData(key) as string ?? ConfigurationManager.AppSettings[key];
        }

        private static uint ToNumber(IPAddress ip)
        {
            var bytes = ip.GetAddressBytes();
            return bytes.Length == 4 ? (uint)(bytes[0] << 24 | bytes[1] << 16 | bytes[2] << 8 | bytes[3]) : 0;
        }

        private static bool Covers(NTMDiscoveryJobConfiguration discovery, IPAddress ip)
        {
            var number = ToNumber(ip);
            return (discovery.IPAddresses ?? new List<string>()).Any(x => IPAddress.Parse(x).Equals(ip))
                || (discovery.Subnets ?? new List<Subnet>()).Any(x => (number & ToNumber(IPAddress.Parse(x.SubnetMask))) == (ToNumber(IPAddress.Parse(x.SubnetIP)) & ToNumber(IPAddress.Parse(x.SubnetMask))))
                || (discovery.IPRanges ?? new List<Orion.Topology.Common.IpAddressRange>()).Any(x => ToNumber(IPAddress.Parse(x.Start)) <= number && number <= ToNumber(IPAddress.Parse(x.End)));
        }

        /// <summary>
        /// Whether the device answers to the credential, and with which SNMP version (SNMP1 or
        /// SNMP2c for a community, SNMP3 for a user; WMI and VMware logins leave it unset).
        /// </summary>
        private static bool Answers(XElement device, Credential credential, out SNMPVersion version)
        {
            version = 0;
            switch (credential)
            {
                case SnmpCredentialsV2 v2:
                    var agent = device.Elements("snmp").FirstOrDefault(x => (string)x.Attribute("version") != "3" && (string)x.Attribute("community") == v2.Community);
                    version = (string)agent?.Attribute("version") == "1" ? SNMPVersion.SNMP1 : SNMPVersion.SNMP2c;
                    return agent != null;
                case SnmpCredentialsV3 v3:
                    version = SNMPVersion.SNMP3;
                    return device.Elements("snmp").Any(x => (string)x.Attribute("version") == "3"
                        && (string)x.Attribute("user") == v3.UserName
                        && ((string)x.Attribute("context") ?? "") == (v3.Context ?? "")
                        && string.Equals((string)x.Attribute("auth") ?? "No", v3.AuthenticationType.ToString(), StringComparison.OrdinalIgnoreCase)
                        && (v3.AuthenticationType == SNMPv3AuthType.No || (string)x.Attribute("authKey") == v3.AuthenticationPassword)
                        && string.Equals((string)x.Attribute("priv") ?? "No", v3.PrivacyType.ToString(), StringComparison.OrdinalIgnoreCase)
                        && (v3.PrivacyType == SNMPv3PrivacyType.No || (string)x.Attribute("privKey") == v3.PrivacyPassword));
                case UsernameCredentials login:
                    return device.Elements(login.IsVimCredential ? "vim" : "wmi")
                        .Any(x => (string)x.Attribute("user") == login.Username && (string)x.Attribute("password") == login.Password);
                default:
                    return false;
            }
        }

        /// <summary>
        /// The subnet both ends of a link have their interface addresses in, or null when they do
        /// not share one (a layer 2 link).
        /// </summary>
        private static Subnet SharedSubnet(XElement source, int sourceIndex, XElement mapped, int? mappedIndex)
        {
            var a = source.Elements("interface").FirstOrDefault(x => (int)x.Attribute("index") == sourceIndex);
            var b = mapped.Elements("interface").FirstOrDefault(x => (int?)x.Attribute("index") == mappedIndex);
            if (a?.Attribute("ip") == null || a.Attribute("mask") == null || b?.Attribute("ip") == null)
            {
                return null;
            }
            var mask = ToNumber(IPAddress.Parse((string)a.Attribute("mask")));
            var network = ToNumber(IPAddress.Parse((string)a.Attribute("ip"))) & mask;
            if ((ToNumber(IPAddress.Parse((string)b.Attribute("ip"))) & mask) != network)
            {
                return null;
            }
            return new Subnet(new IPAddress(BitConverter.GetBytes(network).Reverse().ToArray()).ToString(), (string)a.Attribute("mask"));
        }
    }
}
