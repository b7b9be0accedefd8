using System.Text.RegularExpressions;

namespace ValteMex.Orion.Topology.Common.Helpers
{
    /// <summary>
    /// Checks of user-entered addresses and host names.
    /// </summary>
    public static class ValidationHelper
    {
        private static readonly Regex IPv4Regex = new Regex(
            @"^(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)(\.(25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)){3}$", RegexOptions.Compiled);

        private static readonly Regex HostNameRegex = new Regex(
            @"^(?=.{1,253}$)([A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?)(\.[A-Za-z0-9]([A-Za-z0-9-]{0,61}[A-Za-z0-9])?)*\.?$", RegexOptions.Compiled);

        /// <summary>
        /// True for a dotted-decimal IPv4 address of four parts, each 0-255.
        /// </summary>
        public static bool ValidateIPv4(string address)
        {
            return !string.IsNullOrEmpty(address) && IPv4Regex.IsMatch(address.Trim());
        }

        /// <summary>
        /// True for a DNS host name (labels of letters, digits and inner hyphens) that is not all digits and dots.
        /// </summary>
        public static bool ValidateHostName(string hostName)
        {
            if (string.IsNullOrWhiteSpace(hostName))
                return false;
            hostName = hostName.Trim();
            return HostNameRegex.IsMatch(hostName) && !Regex.IsMatch(hostName, @"^[\d.]+$");
        }
    }
}
