using System.Net;
using System.Net.Sockets;
using ValteMex.Common.Net;

namespace ValteMex.Orion.Core.Common
{
	public static class IPAddressExtensions
	{
		/// <summary>
		/// The address as it stands in a URI's host part: IPv6 in brackets.
		/// </summary>
		public static string ToStringIpForUri(this IPAddress address)
		{
			string text = address.ToStringIp();
			return address.AddressFamily == AddressFamily.InterNetworkV6 && !address.IsIPv4MappedToIPv6 ? "[" + text + "]" : text;
		}
	}
}
