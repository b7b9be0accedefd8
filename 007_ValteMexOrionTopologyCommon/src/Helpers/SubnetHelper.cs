/*
 * Converts IPv4 subnets between forms and expands user text into address lists. Masks convert both
 * ways between a prefix length and dotted text. For range checks and host-bound arithmetic,
 * addresses are handled as big-endian 32-bit unsigned integers. GetAllIPsFromText is the main
 * pipeline: it sorts each entry into a range, a single address, a CIDR block or a host name, then
 * expands each group with the range, subnet and DNS helpers. A shared static logger records
 * subnets that fail validation and names that do not resolve.
 */
using ValteMex.Common.Net;
using ValteMex.Orion.Core.Common;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Topology.Common.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;

namespace ValteMex.Orion.Topology.Common.Helpers
{
    public static class SubnetHelper
    {
        private static ValteMex.Logging.Log log = new ValteMex.Logging.Log();

        /// <summary>
        /// Fills the four octets from left to right. While more than 8 bits remain, the octet is
        /// 255. The octet holding the last bits sets them from the top bit down. For 20: 255, 255,
        /// then 4 bits give 128+64+32+16 = 240, and the last octet is 0, so the result is
        /// 255.255.240.0. A count of exactly 8 reaches the else branch, which still yields 255.
        /// </summary>
        public static string CidrToDecimalMask(int cidr)
        {
            if (cidr > 32 || cidr < 0)
            {
                throw new ArgumentException("CIDR-notation vor IPv4 was not correct");
            }

            string[] decimalMask = new string[4];

            for (int i = 0; i < 4; i++)
            {
                if (cidr > 8)
                {
                    decimalMask[i] = "255";
                    cidr -= 8;
                }
                else
                {
                    int octet = 0;
                    int currentBitPosition = 7;
                    for (; cidr > 0; cidr--)
                    {
                        octet += (int)Math.Pow(2, currentBitPosition);
                        currentBitPosition--;
                    }

                    decimalMask[i] = octet.ToString(CultureInfo.InvariantCulture);
                }
            }

            return string.Format("{0}.{1}.{2}.{3}", decimalMask[0], decimalMask[1], decimalMask[2], decimalMask[3]);
        }

        public static uint SubnetToCIDR(string subnetStr)
        {
            if (string.IsNullOrEmpty(subnetStr))
            {
                throw new ArgumentNullException("subnetStr");
            }

            byte[] parts = (System.Net.IPAddress.Parse(subnetStr)).GetAddressBytes();

            uint ip = 16777216 * Convert.ToUInt32(parts[0]) +
                      65536 * Convert.ToUInt32(parts[1]) +
                      256 * Convert.ToUInt32(parts[2]) +
                      Convert.ToUInt32(parts[3]);
            // 2147483648 is 2^31, the top bit; it moves right one place for each matched bit.
            uint mask = 2147483648;
            uint prefix = 0;

            for (int i = 0; i < 32; i++)
            {
                if (!((mask & ip).Equals(mask)))
                {
                    break;
                }

                prefix++;
                mask = mask >> 1;
            }

            return prefix;
        }

        /// <summary>
        /// Accepts address/prefix text with an IPv4 address and a prefix from 0 to 32. On success
        /// it returns a copy rebuilt from the parsed address and integer. Every rejection returns
        /// false and leaves validCidr null instead of throwing.
        /// </summary>
        public static bool IsCidrNotation(string cidr, out string validCidr)
        {
            validCidr = null;

            if (!VerifyStringNotNullOrEmptyOrBlank(cidr))
            {
                return false;
            }

            string[] parts = cidr.Split('/');
            if (parts.Length != 2)
            {
                return false;
            }

            IPAddress ip;
            // TryParse also accepts IPv6 text, so the address must be IPv4 for the prefix range of 0 to 32.
            if (!IPAddress.TryParse(parts[0], out ip) || ip.AddressFamily != AddressFamily.InterNetwork)
            {
                return false;
            }

            int prefix;
            if (!int.TryParse(parts[1], out prefix))
            {
                return false;
            }

            // CidrToDecimalMask is called only for its range check. A prefix outside 0 to 32
            // throws ArgumentException, which becomes false here.
            try
            {
                CidrToDecimalMask(int.Parse(parts[1]));
                validCidr = string.Format("{0}/{1}", ip, prefix);
            }
            catch (ArgumentException)
            {
                return false;
            }

            return true;
        }

        private static bool VerifyStringNotNullOrEmptyOrBlank(string strParam)
        {
            if (string.IsNullOrEmpty(strParam))
            {
                return false;
            }

            return (strParam.Trim().Length > 0);
        }

        public static bool ValidateIpRange(System.Net.IPAddress startAddress, System.Net.IPAddress endAddress)
        {
            if (startAddress == null)
                throw new ArgumentNullException("startAddress");

            if (endAddress == null)
                throw new ArgumentNullException("endAddress");

            if (startAddress.AddressFamily != AddressFamily.InterNetwork
                || endAddress.AddressFamily != AddressFamily.InterNetwork)
                throw new InvalidOperationException("Both addresses must be IPv4.");

            uint a = IPv4ToUint(startAddress);
            uint b = IPv4ToUint(endAddress);

            return a <= b;
        }

        public static void GetStartEndAddressForSubnet(Subnet subnet, out IPAddress start, out IPAddress end)
        {
            if (subnet == null)
                throw new ArgumentNullException("subnet");

            byte[] address = IPAddress.Parse(subnet.SubnetIP).GetAddressBytes();
            byte[] mask = IPAddress.Parse(subnet.SubnetMask).GetAddressBytes();
            // uadd is a signed int, so a first octet of 128 or more makes it negative. The uint
            // casts below keep the same bits.
            int uadd = (address[0] << 24) + (address[1] << 16) + (address[2] << 8) + address[3];
            uint umask = ((uint)mask[0] << 24) + ((uint)mask[1] << 16) + ((uint)mask[2] << 8) + mask[3];
            uint uStart = (((uint)uadd) & umask) + 1;
            uint uEnd = (((uint)uadd) | ~umask) - 1;
            start = UintToIPv4(uStart);
            end = UintToIPv4(uEnd);
        }

        internal static uint IPv4ToUint(IPAddress address)
        {
            if (address == null)
                throw new ArgumentNullException("address");

            if (address.AddressFamily != AddressFamily.InterNetwork)
                throw new InvalidOperationException("Address must be IPv4.");

            byte[] addrBytes = address.GetAddressBytes();
            return ((uint)addrBytes[0] << 24) + ((uint)addrBytes[1] << 16) + ((uint)addrBytes[2] << 8) + addrBytes[3];
        }

        /// <summary>
        /// On little-endian hosts BitConverter emits the low byte first, so the bytes are reversed
        /// to put the high octet first; there 167772161 becomes 10.0.0.1.
        /// </summary>
        internal static IPAddress UintToIPv4(uint ip)
        {
            byte[] intToByte = BitConverter.GetBytes(ip);
            return new IPAddress(new[] { intToByte[3], intToByte[2], intToByte[1], intToByte[0] });
        }

        /// <summary>
        /// Returns true only when the computed start is not above the end, so /31 and /32 give
        /// false. A failure to parse the address or mask is logged as a warning and also gives
        /// false.
        /// </summary>
        public static bool ValidateSubnetIPRange(Subnet subnet)
        {
            try
            {
                IPAddress start;
                IPAddress end;
                GetStartEndAddressForSubnet(subnet, out start, out end);

                return ValidateIpRange(start, end);
            }
            catch (Exception e)
            {
                log.WarnFormat("Unable to validate subnet IP range. IP:'{0}', Mask:'{1}'. Exception details:{2}", subnet.SubnetIP, subnet.SubnetMask, e.Message);
            }

            return false;
        }

        public static bool ValidateSubnetIPRange(string ip, string mask)
        {
            if (string.IsNullOrEmpty(ip) || string.IsNullOrEmpty(mask))
                return false;

            Subnet subnet = new Subnet(ip, mask);
            return ValidateSubnetIPRange(subnet);
        }

        /// <summary>
        /// Usable hosts excluding network and broadcast: /24 gives 255 - 1 = 254, /30 gives 2;
        /// prefixes above 30 give 0, and /0 gives int.MaxValue.
        /// </summary>
        public static int GetIPCount(string subnetMask)
        {
            if (string.IsNullOrEmpty(subnetMask)) return 0;

            // The prefix comes from SubnetToCIDR, so only the mask's leading one bits count; /20
            // gives 4095 - 1 = 4094.
            uint cidr = SubnetToCIDR(subnetMask);
            if (cidr <= 30)
            {
                return (int)Math.Min((uint.MaxValue >> (int)cidr) - 1, int.MaxValue);
            }
            return 0;
        }

        public static bool IsHugeSubnet(Subnet subnet)
        {
            if (subnet == null)
                throw new ArgumentNullException("subnet");

            // The cutoff of 2000 falls between /22 (1022 hosts) and /21 (2046), so /21 and
            // anything wider counts as huge.
            return GetIPCount(subnet.SubnetMask) >= 2000;
        }

        /// <summary>
        /// Accepts start-end text made of two IPv4 addresses where start is not above end, and
        /// returns the range rebuilt from the parsed addresses. The input must not be null, because
        /// it is trimmed first. A single address, or more than one dash, gives false.
        /// </summary>
        public static bool IsIpRange(string ipRangeForCheck, out string ipNewRange)
        {
            ipNewRange = null;
            ipRangeForCheck = ipRangeForCheck.Trim();
            string[] ipStartAndEndArr = ipRangeForCheck.Split('-');

            if (ipStartAndEndArr.Count() != 2)
            {
                return false;
            }

            if (!ValidationHelper.ValidateIPv4(ipStartAndEndArr[0]) || !ValidationHelper.ValidateIPv4(ipStartAndEndArr[1]))
            {
                return false;
            }

            IPAddress ipAddrStart;
            if (IPAddress.TryParse(ipStartAndEndArr[0], out ipAddrStart))
            {
                IPAddress ipAddrEnd;
                if (IPAddress.TryParse(ipStartAndEndArr[1], out ipAddrEnd))
                {
                    if (!IsRangeCorrect(ipAddrStart.ToString(), ipAddrEnd.ToString()))
                    {
                        return false;
                    }
                    else
                    {
                        ipNewRange = ipAddrStart + "-" + ipAddrEnd;
                        return true;
                    }
                }
                return false;
            }
            return false;
        }

        public static bool IsRangeCorrect(string first, string last)
        {
            string[] firstSplit = first.Split('.');
            string[] lastSplit = last.Split('.');
            for (int i = 0; i < lastSplit.Length; i++)
            {
                int lastOctet = int.Parse(lastSplit[i]);
                int firstOctet = int.Parse(firstSplit[i]);
                if (firstOctet < lastOctet)
                {
                    return true;
                }
                if (firstOctet > lastOctet)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Lists host addresses of each subnet in order, without network and broadcast addresses;
        /// a /31 or /32 subnet has none.
        /// </summary>
        public static List<string> GetAllIPsFromSubnets(IEnumerable<Subnet> subnets)
        {
            List<string> list = new List<string>();
            foreach (Subnet subnet in subnets)
            {
                IPAddress startAddress;
                IPAddress endAddress;
                // Skipping prefixes above 30 ensures start lies below endAddress, which the walk
                // below must reach in order to stop.
                if (SubnetToCIDR(subnet.SubnetMask) > 30)
                    continue;
                GetStartEndAddressForSubnet(subnet, out startAddress, out endAddress);
                string startAddressString = startAddress.ToStringIp();
                list.Add(startAddressString);
                while (true)
                {
                    IPAddress nextAddress = IPHelper.GetNextIPAddress(IPAddress.Parse(startAddressString));
                    if (object.Equals(nextAddress, endAddress))
                    {
                        break;
                    }
                    startAddressString = nextAddress.ToStringIp();
                    list.Add(startAddressString);
                }
                list.Add(endAddress.ToStringIp());
            }

            return list;
        }

        /// <summary>
        /// Walks each range from RangeBegin to RangeEnd inclusive; equal ends contribute one entry.
        /// The stop test compares text, so RangeEnd must match how ToStringIp renders the address.
        /// </summary>
        public static List<string> GetAllIPsFromIPRanges(IEnumerable<IPAddressRange> ranges)
        {
            List<string> list = new List<string>();
            foreach (IPAddressRange ipaddressrange in ranges)
            {
                list.Add(ipaddressrange.RangeBegin);
                if (ipaddressrange.RangeBegin == ipaddressrange.RangeEnd)
                {
                    continue;
                }
                string lastIP = ipaddressrange.RangeBegin;
                string nextIPAddress;
                while ((nextIPAddress = IPHelper.GetNextIPAddress(IPAddress.Parse(lastIP)).ToStringIp()) != ipaddressrange.RangeEnd)
                {
                    lastIP = nextIPAddress;
                    list.Add(lastIP);
                }
                list.Add(ipaddressrange.RangeEnd);
            }
            return list;
        }

        /// <summary>
        /// Keeps only the first IPv4 answer for each name. A name with no IPv4 address is turned
        /// into a SocketException so it shares the failure path: it is logged and skipped. Only
        /// SocketException is caught.
        /// </summary>
        public static List<string> GetIPsFromHostNames(IEnumerable<string> hostNames)
        {
            List<string> list = new List<string>();
            foreach (string hostName in hostNames)
            {
                try
                {
                    IPAddress ipv4Address = Dns.GetHostAddresses(hostName).FirstOrDefault(ipaddress => ipaddress.AddressFamily == AddressFamily.InterNetwork);
                    if (ipv4Address != null)
                    {
                        list.Add(ipv4Address.ToString());
                    }
                    else
                    {
                        throw new SocketException();
                    }
                }
                catch (SocketException ex)
                {
                    log.Warn(string.Format("Can't get IP address for hostname {0}", hostName), ex);
                }
            }
            return list;
        }

        /// <summary>
        /// Classifies each entry in order: range, single address, CIDR block, then host name. The
        /// first match wins, and unmatched entries are dropped. IPAddress.TryParse also accepts
        /// IPv6 text, so such entries are kept as single addresses. A CIDR entry whose Subnet
        /// cannot be built is dropped silently.
        /// </summary>
        public static List<string> GetAllIPsFromText(string[] text)
        {
            var ipRanges = new List<IPAddressRange>();
            var ipAddresses = new List<string>();
            var subnets = new List<Subnet>();
            var hostNames = new List<string>();
            foreach (string subString in text)
            {
                string ipRange;
                IPAddress ip;
                string subnet;
                if (IsIpRange(subString, out ipRange))
                {
                    string[] ipRangeArr = ipRange.Split('-');
                    IPAddressRange addressRange = new IPAddressRange() { RangeBegin = ipRangeArr[0], RangeEnd = ipRangeArr[1] };
                    ipRanges.Add(addressRange);
                    continue;
                }

                if (IPAddress.TryParse(subString, out ip))
                {
                    ipAddresses.Add(ip.ToString());
                    continue;
                }

                if (IsCidrNotation(subString, out subnet))
                {
                    try
                    {
                        string[] subnetArr = subnet.Split('/');

                        Subnet s = new Subnet(subnetArr[0], CidrToDecimalMask(int.Parse(subnetArr[1])));
                        subnets.Add(s);
                    }
                    catch (Exception)
                    {
                    }

                    continue;
                }

                if (ValidationHelper.ValidateHostName(subString))
                {
                    hostNames.Add(subString);
                }
            }

            // Results are grouped by kind, not by input order: addresses, resolved names, ranges,
            // then subnets. Duplicates are kept.
            List<string> allIPs = new List<string>(ipAddresses);
            allIPs.AddRange(GetIPsFromHostNames(hostNames));
            allIPs.AddRange(GetAllIPsFromIPRanges(ipRanges));
            allIPs.AddRange(GetAllIPsFromSubnets(subnets));
            return allIPs;
        }
    }
}
