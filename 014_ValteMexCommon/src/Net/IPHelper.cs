using System;
using System.Net;
using System.Net.Sockets;

namespace ValteMex.Common.Net
{
	/// <summary>
	/// Address arithmetic and formatting for IPv4 and IPv6 addresses.
	/// </summary>
	public static class IPHelper
	{
		/// <summary>
		/// Returns the address that follows <paramref name="address"/>, wrapping around after the last one.
		/// </summary>
		public static IPAddress GetNextIPAddress(IPAddress address)
		{
			if (address == null)
				throw new ArgumentNullException(nameof(address));
			byte[] bytes = address.GetAddressBytes();
			for (int i = bytes.Length - 1; i >= 0; i--)
			{
				if (++bytes[i] != 0)
					break;
			}
			return new IPAddress(bytes);
		}

		/// <summary>
		/// The address as text: dotted for IPv4 (an IPv4-mapped IPv6 address is shown as IPv4), without scope for IPv6.
		/// </summary>
		public static string ToStringIp(this IPAddress address)
		{
			if (address == null)
				return null;
			if (address.AddressFamily == AddressFamily.InterNetworkV6 && address.IsIPv4MappedToIPv6)
				address = address.MapToIPv4();
			if (address.AddressFamily == AddressFamily.InterNetworkV6 && address.ScopeId != 0)
				address = new IPAddress(address.GetAddressBytes());
			return address.ToString();
		}
	}
}
