/*
 * Holds an IPv4 start and end as text for data-contract serialization. The constructor throws
 * ArgumentNullException for a null or empty end, FormatException when either end is not IPv4, and
 * ArgumentException when start is numerically above end. A constructed range therefore runs
 * upward.
 */
using ValteMex.Orion.Topology.Common.Helpers;
using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Topology.Common
{
    [DataContract(Name = "IpAddressRange")]
    public class IpAddressRange : IEquatable<IpAddressRange>
    {
        [DataMember(Name = "Start")]
        public string Start { get; private set; }

        [DataMember(Name = "End")]
        public string End { get; private set; }

        public IpAddressRange(string start, string end)
        {
            if (string.IsNullOrEmpty(start))
            {
                throw new ArgumentNullException("start");
            }
            if (string.IsNullOrEmpty(end))
            {
                throw new ArgumentNullException("end");
            }

            ValidateIpStrings(start, end);

            Start = start;
            End = end;
        }

        /// <summary>
        /// Compares the stored text with a culture-sensitive comparison, not the parsed addresses.
        /// </summary>
        public bool Equals(IpAddressRange other)
        {
            return other != null && Start.Equals(other.Start, StringComparison.CurrentCulture) && End.Equals(other.End, StringComparison.CurrentCulture);
        }

        public override bool Equals(Object obj)
        {
            return obj is IpAddressRange && Equals(obj as IpAddressRange);
        }

        public override int GetHashCode()
        {
            // Sums the two text hashes; equal ranges give equal sums.
            return Start.GetHashCode() + End.GetHashCode();
        }

        private void ValidateIpStrings(string start, string end)
        {
            if (!ValidationHelper.ValidateIPv4(start) || !ValidationHelper.ValidateIPv4(end))
            {
                throw new FormatException("Both start and end addresses should be valid IPv4 addresses");
            }

            var ipAddressComparer = new IPv4AddressComparer();
            if (ipAddressComparer.Compare(System.Net.IPAddress.Parse(start), System.Net.IPAddress.Parse(end)) > 0)
            {
                throw new ArgumentException("start address is bigger than end address");
            }

        }
    }
}
