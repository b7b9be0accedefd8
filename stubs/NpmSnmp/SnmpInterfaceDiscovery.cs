// Stand-in for a device's SNMP agent, as the INpmDiscovery plug-in the NPM discovery job loads: it
// answers only for the address, port and community (or SNMPv3 user and keys) that its interface-table
// file lists, and returns that device's interface table.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ValteMex.NPM.Common.Discovery;
using ValteMex.NPM.Common.Models.Discovery;
using ValteMex.Orion.Core.Models.Credentials;

namespace ValteMex.Stubs.NpmSnmp
{
	/// <summary>
	/// The interface-table file is the environment variable NPMSNMP_DEVICES, else devices.xml beside this
	/// assembly: &lt;device address= port= community=&gt; with &lt;user name= authType= authPassword= privacyType=
	/// privacyPassword=/&gt; and &lt;interface index= descr= name= alias= type= mac= speed= admin= oper=/&gt; rows.
	/// </summary>
	public class SnmpInterfaceDiscovery : INpmDiscovery
	{
		public const string DevicesVariable = "NPMSNMP_DEVICES";

		public IEnumerable<DiscoveredInterface> DoDiscovery(NpmDiscoveryConfiguration configuration)
		{
			var device = LoadDevices().Elements("device").FirstOrDefault(d =>
				(string)d.Attribute("address") == configuration.IPAddress
				&& ((uint?)d.Attribute("port") ?? 161) == configuration.SNMPPort);
			if (device == null)
				throw NoResponse(configuration);

			var v3 = configuration.SNMPCredentials as SnmpCredentialsV3;
			if (v3 != null)
			{
				var user = device.Elements("user").FirstOrDefault(u => (string)u.Attribute("name") == v3.UserName);
				if (user == null)
					throw Report(configuration, "unknown user name");
				if (Auth(user) != v3.AuthenticationType || (string)user.Attribute("authPassword") != v3.AuthenticationPassword)
					throw Report(configuration, "wrong digest");
				if (Privacy(user) != v3.PrivacyType || (string)user.Attribute("privacyPassword") != v3.PrivacyPassword)
					throw Report(configuration, "decryption error");
			}
			else
			{
				// An agent drops a request with another community without answering it.
				var v2 = configuration.SNMPCredentials as SnmpCredentialsV2;
				if (v2 == null || (string)device.Attribute("community") != v2.Community)
					throw NoResponse(configuration);
			}

			return device.Elements("interface").Select(i => new DiscoveredInterface
			{
				InterfaceIndex = (int)i.Attribute("index"),
				InterfaceName = (string)i.Attribute("descr"),
				IfName = (string)i.Attribute("name"),
				InterfaceAlias = (string)i.Attribute("alias"),
				InterfaceType = (int?)i.Attribute("type") ?? 1,
				PhysicalAddress = (string)i.Attribute("mac"),
				InterfaceSpeed = (decimal?)i.Attribute("speed") ?? 0,
				AdminStatus = (int?)i.Attribute("admin") ?? 1,
				OperStatus = (int?)i.Attribute("oper") ?? 1
			}).ToList();
		}

		private static XElement LoadDevices()
		{
			string file = Environment.GetEnvironmentVariable(DevicesVariable);
			if (string.IsNullOrEmpty(file))
				file = Path.Combine(Path.GetDirectoryName(new Uri(typeof(SnmpInterfaceDiscovery).Assembly.CodeBase).LocalPath), "devices.xml");
			return XElement.Load(file);
		}

		private static SNMPv3AuthType Auth(XElement user)
		{
			return (SNMPv3AuthType)Enum.Parse(typeof(SNMPv3AuthType), (string)user.Attribute("authType") ?? "No");
		}

		private static SNMPv3PrivacyType Privacy(XElement user)
		{
			return (SNMPv3PrivacyType)Enum.Parse(typeof(SNMPv3PrivacyType), (string)user.Attribute("privacyType") ?? "No");
		}

		private static TimeoutException NoResponse(NpmDiscoveryConfiguration configuration)
		{
			return new TimeoutException(string.Format("No SNMP response from {0}:{1} within {2} ms",
				configuration.IPAddress, configuration.SNMPPort, configuration.SNMPTimeout));
		}

		private static InvalidOperationException Report(NpmDiscoveryConfiguration configuration, string reason)
		{
			return new InvalidOperationException(string.Format("SNMPv3 report from {0}:{1}: {2}",
				configuration.IPAddress, configuration.SNMPPort, reason));
		}
	}
}
