/*
 * Assembles the configuration for a full topology job one step at a time. The constructor builds
 * the base configuration once: calculation settings come from an XML file under the temp
 * directory, the hop count starts at 0, the credential list is empty, and SNMP and WMI global
 * settings are added with node and interface polling planners. Each setter and Register overload
 * changes that single Config object and returns the same plan, so calls can be chained. The
 * subnet, range and address lists are created the first time something is added to them.
 * CidrToMask and MaskToCidr convert between prefix lengths and dotted IPv4 masks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Serialization;
using ValteMex.MSP.Topology.Adapter.Utility;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.NTM.BusinessLayer.Models;
using ValteMex.NTM.Data.Credentials;
using ValteMex.Orion.Topology.Common.Discovery.Models;
using ValteMex.NTM.Pollers;
using ValteMex.NTM.Pollers.Planning;
using ValteMex.Orion.Core.Models.Credentials;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.Orion.Pollers.Framework.SNMP;
using ValteMex.Orion.Pollers.Framework.WMI;
using ValteMex.Orion.Topology.Calculation.Models;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    internal class TopologyPlan
    {
        /// <summary>
        /// Created once in the constructor and never replaced, so every chained call edits this
        /// same object.
        /// </summary>
        internal FullTopologyJobConfiguration Config { get; } 

        /// <summary>
        /// Throws if the calculation settings file cannot be opened or deserialized, so no plan
        /// exists without that file.
        /// </summary>
        public TopologyPlan()=> Config=StartConfig();

        public TopologyPlan SetHopCount(int hops)
        {
            Config.DiscoveryPhaseConfiguration.HopCount = hops;

            return this;
        }

        public TopologyPlan SetDoNotScanIPs(List<string> excludeIps)
        {
            // The caller's list is stored by reference, so later changes the caller makes to it
            // show up in the configuration.
            Config.DiscoveryPhaseConfiguration.DoNotScanIPs = excludeIps;

            return this;
        }

        public TopologyPlan Register(ValteMex.MSP.Topology.Models.Models.Subnet subnet)
        {
            // IPAddress.Parse throws on text that is not an address, and IPv6 addresses are
            // rejected here before anything is added.
            if (IPAddress.Parse(subnet.Address).AddressFamily != AddressFamily.InterNetwork)
                throw new NotSupportedException("ipv4 subnets only");

            var config = Config.DiscoveryPhaseConfiguration;
            if (config.Subnets == null)
                config.Subnets = new List<ValteMex.Orion.Core.Models.Discovery.Subnet>();

            // The prefix length becomes a dotted mask, e.g. a CIDR of 24 gives 255.255.255.0.
            var entry = new ValteMex.Orion.Core.Models.Discovery.Subnet(subnet.Address, CidrToMask(subnet.CIDR));
            config.Subnets.Add(entry);

            return this;
        }

        public TopologyPlan Register(IpRange ipRange)
        {
            var config = Config.DiscoveryPhaseConfiguration;

            if (config.IPRanges == null)
                config.IPRanges = new List<IpAddressRange>();

            var entry = new IpAddressRange(ipRange.Start.ToString(), ipRange.End.ToString());
            config.IPRanges.Add(entry);

            return this;
        }

        public TopologyPlan Register(IPAddress ip)
        {
            var config = Config.DiscoveryPhaseConfiguration;
            
            if (config.IPAddresses == null)
                config.IPAddresses = new List<string>();

            config.IPAddresses.Add(ip.ToString());

            return this;
        }

        /// <summary>
        /// Converts a model credential into the matching shared credential type and adds it to
        /// ValidCredentials. Any type other than the four checked here is skipped without error.
        /// Each converted credential gets a new random GUID as its name.
        /// </summary>
        public TopologyPlan Register(ValteMex.MSP.Topology.Models.Models.Credential credential)
        {
            var config = Config.DiscoveryPhaseConfiguration;

            ValteMex.Orion.Core.SharedCredentials.Credential shared=null;

            // SNMP community credentials map to the v2 type and carry the community string, order
            // and id.
            if (credential is SnmpCommunity v1)
            {
                shared = new SnmpCredentialsV2()
                {
                    Community = v1.Community,
                    Order = v1.Order,
                    ID =v1.Id,
                    Name = Guid.NewGuid().ToString()
                };
            }

            if (credential is SnmpCredential v3)
            {
                shared = new SnmpCredentialsV3(){
                    ID = v3.Id,
                    Order = v3.Order,
                    Name = Guid.NewGuid().ToString(),
                    UserName = v3.SecurityName,
                    Context=v3.ContextName,
                    PrivacyType = v3.PrivacyProtocol.UnNormalize(),
                    PrivacyPassword=v3.PrivacyKey,
                    PrivacyKeyIsPassword = v3.PrivacyKeyIsPassword,
                    AuthenticationType = v3.AuthProtocol.UnNormalize(),
                    AuthenticationPassword=v3.AuthKey,
                    AuthenticationKeyIsPassword = v3.AuthKeyIsPassword
                };
            }

            if (credential is WmiCredential wmi)
            {
                shared = new UsernameCredentials()
                {
                    ID = wmi.Id,
                    Name = Guid.NewGuid().ToString(),
                    Username = wmi.UserName,
                    Password = wmi.Password
                };
            }

            if (credential is VimCredential vim)
            {
                shared = new UsernameCredentials()
                {
                    ID = vim.Id,
                    Name = Guid.NewGuid().ToString(),
                    Username = vim.UserName,
                    Password = vim.Password,
                    IsVimCredential =true
                };

                // VIM credentials also go into the VIM plugin's selection, so the same object ends
                // up in both lists.
                config.VIMConfiguration.SelectedCredentials.Add(shared);
            }

            // Null here means none of the type checks matched.
            if(shared!=null)
                config.ValidCredentials.Add(shared);

            return this;
        }

        public TopologyPlan SetIgnoreIcmpOnly(bool ignoreIcmpOnly)
        {
            Config.DiscoveryPhaseConfiguration.DisableICMP = ignoreIcmpOnly;

            return this;
        }

        /// <summary>
        /// Reads calculation.txt from a valtemex.msp.topology folder in the temp path as XML. The
        /// file must already exist there.
        /// </summary>
        private static CalculationConfiguration LoadConfig()
        {
            var path = Path.Combine(Path.Combine(Path.GetTempPath(), "valtemex.msp.topology"), @"calculation.txt");

            using (var stream = File.OpenRead(path))
            {
                var serializer = new XmlSerializer(typeof(CalculationConfiguration));
                return (CalculationConfiguration)serializer.Deserialize(stream);
            }
        }

        private static FullTopologyJobConfiguration StartConfig()
        {
            var calculationconfig=LoadConfig();

            return new FullTopologyJobConfiguration
            {
                DiscoveryPhaseConfiguration = new NTMDiscoveryJobConfiguration
                {
                    HopCount = 0,
                    ValidCredentials = new List<ValteMex.Orion.Core.SharedCredentials.Credential>(),
                    VIMConfiguration = new VimDiscoveryPluginConfiguration()
                },
                PollingGlobalSettings = new PollingConfiguration
                {
                    GlobalSettings = new List<GlobalSettingsBase> { new SnmpGlobalSettings(), new WmiGlobalSettings() },

                    PollingPlanners = new List<string>
                    {
                        KnownPollingPlanners.NodePollingPlanner,
                        KnownPollingPlanners.InterfacePollingPlanner
                    }
                },
                TopologyCalculationSettings = calculationconfig,
                TopologyLoggingConfiguration = new TopologyLoggingConfiguration()
            };
        }

        /// <summary>
        /// Fills the mask one octet at a time: each full 8 bits of prefix gives 255, and any
        /// remainder builds one partial octet by shifting in ones from the top. For 20: 255, 255,
        /// then 4 bits give 0x80, 0xC0, 0xE0, 0xF0 = 240, so the result is 255.255.240.0.
        /// </summary>
        internal static string CidrToMask(uint cidr)
        {

            var mask = new byte[4];
            // Clamping to 32 keeps the index within the four octets. For 32, the loop ends after
            // the fourth octet because cidr reaches 0.
            cidr = Math.Min(cidr, 32);

            var index = 0;
            while (cidr > 0)
            {
                uint valuetoset = cidr >= 8 ? 8 : cidr;

                byte octet = 0;
                while (valuetoset-- > 0)
                {
                    // Shifts the existing bits right and sets the top bit, adding one more leading
                    // 1.
                    octet = (byte)(0x80 | octet >> 1);
                }
                mask[index] = octet;
                // A partial octet is always the last one, so the loop stops here. Subtracting 8
                // from a value below 8 would wrap the unsigned count.
                if (cidr < 8)
                    break;
                cidr -= 8;
                index += 1;
            }

            return $"{mask[0]}.{mask[1]}.{mask[2]}.{mask[3]}";

        }

        internal static uint MaskToCidr(string mask)
        {
            uint ret = 0;

            foreach (var item in (mask??string.Empty).Split('.').Select(x=>x.Trim()).Where(x=>x.Length>0))
            {
                if (!uint.TryParse(item, out var value))
                    return ret;

                for (int ix = 0; ix < 8; ++ix)
                {
                    if ((value & 0x80) == 0)
                        return ret;

                    ret++;

                    value <<= 1;
                }
            }
            return ret;
        }
    }
}
