using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// An address as a guest or host reports it: the text, and the parsed address when the text is one.
	/// </summary>
	public class IPAddressStorage
	{
		public IPAddressStorage(string address)
		{
			IPAddressAsString = address;
			IPAddress parsed;
			if (address != null && System.Net.IPAddress.TryParse(address.Trim(), out parsed))
			{
				IPAddressTyped = parsed;
				IPAddressAsString = address.Trim();
			}
		}

		public string IPAddressAsString { get; private set; }

		/// <summary>
		/// Null when the text is no address.
		/// </summary>
		public IPAddress IPAddressTyped { get; private set; }

		public static IPAddressStorage ParseIPAddress(string address)
		{
			return new IPAddressStorage(address);
		}

		/// <summary>
		/// The address to show for a machine: the first IPv4 address, else the first IPv6 address, that is
		/// neither loopback nor link-local and does not match <paramref name="ignoredIpAddrRegex"/> (when
		/// set); when there is none, the first parsed address, else the first entry; null for no entries.
		/// </summary>
		public static IPAddressStorage ChooseBestAddress(IEnumerable<IPAddressStorage> addresses, string ignoredIpAddrRegex)
		{
			var list = addresses.ToList();
			Regex ignored = String.IsNullOrEmpty(ignoredIpAddrRegex) ? null : new Regex(ignoredIpAddrRegex);
			Func<IPAddressStorage, bool> usable = a => a.IPAddressTyped != null
				&& !System.Net.IPAddress.IsLoopback(a.IPAddressTyped)
				&& !a.IPAddressTyped.IsIPv6LinkLocal
				&& !a.IPAddressAsString.StartsWith("169.254.", StringComparison.Ordinal)
				&& (ignored == null || !ignored.IsMatch(a.IPAddressAsString));
			return list.FirstOrDefault(a => usable(a) && a.IPAddressTyped.AddressFamily == AddressFamily.InterNetwork)
				?? list.FirstOrDefault(usable)
				?? list.FirstOrDefault(a => a.IPAddressTyped != null)
				?? list.FirstOrDefault();
		}

		public override string ToString()
		{
			return IPAddressAsString;
		}
	}
}
