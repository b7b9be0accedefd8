/*
 * Runs TopologyScanner.Execute on jobs built from subnets, ranges, single addresses, exclusions
 * and credentials. The tests check the nodes, interfaces and connections it reports, and that
 * excluded addresses are never scanned. They also check that unknown SNMPv3 hashes and IPv6
 * subnets are refused.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ValteMex.MSP.Topology.Adapter;
using ValteMex.MSP.Topology.Models.Models;
using Xunit;

namespace ValteMex.Tests.Msp
{
	/// <summary>
	/// T5: TopologyScanner.Execute through the NTM engine stand-in, on the sample network description
	/// (stubs/NtmEngine/network.xml, copied beside the tests).
	/// </summary>
	public class TopologyScannerTests
	{
		/// <summary>
		/// JeLog is set to a no-op, so the scanner's log output is dropped.
		/// </summary>
		private static TopologyResult Scan(TopologyJob job) => new TopologyScanner { JeLog = _ => { } }.Execute(job);

		/// <summary>
		/// Lists the store files in the scanner's temp folder.
		/// </summary>
		private static string[] StoreFiles() => Directory.GetFiles(Path.Combine(Path.GetTempPath(), "valtemex.msp.topology"), "*.sdf");

		private static SnmpCredential V3(SnmpCredentialHash hash) => new SnmpCredential
		{
			Id = 2, SecurityName = "netops", AuthProtocol = hash, AuthKey = "auth-secret", PrivacyProtocol = SnmpCredentialAlgo.AES128, PrivacyKey = "priv-secret"
		};

		private static TopologyJob Job(params Credential[] credentials) => new TopologyJob
		{
			Subnets = new List<Subnet> { new Subnet { Address = "10.20.0.0", CIDR = 24 } },
			Ranges = new List<IpRange> { new IpRange { Start = "10.30.0.10", End = "10.30.0.20" } },
			Ips = new List<string> { "10.40.0.5" },
			ExcludeIps = new List<string> { "10.20.0.9" },
			Credentials = credentials.ToList()
		};

		[Fact]
		public void Execute_ReturnsTheCoveredDevicesThatAnswer_AndDeletesTheStore()
		{
			// An empty scan runs before the first listing, and the listing at the end must equal
			// it, so the real scan leaves no store file behind.
			Scan(new TopologyJob());
			var before = StoreFiles();
			var result = Scan(Job(V3(SnmpCredentialHash.SHA1), new SnmpCommunity { Id = 1, Community = "public" },
				new WmiCredential { Id = 3, UserName = @"EXAMPLE\scanner", Password = "wmi-secret" }, new VimCredential { Id = 4, UserName = "root", Password = "vim-secret" }));

			// Nodes come back in ascending address order: two from the subnet, two from the range
			// and the single address.
			Assert.Equal(new[] { "10.20.0.1", "10.20.0.2", "10.30.0.12", "10.30.0.15", "10.40.0.5" }, result.Nodes.Select(x => x.Ip));
			var node = result.Nodes.ToDictionary(x => x.SysName);
			Assert.Equal(new[] { 2, 3, 1 }, new[] { "core-sw-1", "tor-sw-7", "edge-fw-1" }.Select(x => node[x].SnmpVersion));
			// Each node reports the id of the credential that answered it, in the same node order
			// as above.
			Assert.Equal(new int?[] { 1, 2, 1, 4, 3 }, result.Nodes.Select(x => x.CredentialId));
			Assert.Equal(new[] { DiscoveredRole.Switch, DiscoveredRole.Core }, node["core-sw-1"].Roles.ToArray());
			Assert.Equal(new[] { DiscoveredRole.Switch, DiscoveredRole.ToR }, node["tor-sw-7"].Roles.ToArray());
			Assert.Equal(new[] { DiscoveredRole.Firewall, DiscoveredRole.VPN }, node["edge-fw-1"].Roles.ToArray());
			Assert.Equal(new[] { DiscoveredNodeSubType.Agent, DiscoveredNodeSubType.Other, DiscoveredNodeSubType.Server },
				new[] { "core-sw-1", "edge-fw-1", "app-srv-1" }.Select(x => node[x].SubType).ToArray());

			Assert.Equal(9, result.Interfaces.Count);
			var uplink = result.Interfaces.Single(x => x.NodeId == node["tor-sw-7"].Id && x.InterfaceIndex == 49);
			Assert.Equal(10000000000m, uplink.InterfaceSpeed);

			// The core switch's link to the excluded 10.20.0.9 is gone; the link to the firewall is L3.
			Assert.Equal(3, result.Connections.Count);
			var l2 = result.Connections[0];
			Assert.Equal(new object[] { node["core-sw-1"].Id, node["tor-sw-7"].Id, uplink.InterfaceId, "L2", null },
				new object[] { l2.SourceNodeId, l2.MappedNodeId, l2.MappedInterfaceId, l2.LayerType, l2.BaseSubnet });
			var l3 = result.Connections.Single(x => x.LayerType == "L3");
			// The connection's base subnet CIDR is unsigned, hence 24u.
			Assert.Equal(new object[] { node["edge-fw-1"].Id, "10.30.0.0", 24u }, new object[] { l3.MappedNodeId, l3.BaseSubnet.Address, l3.BaseSubnet.CIDR });

			Assert.Equal(before, StoreFiles());
		}

		[Fact]
		public void ExcludedAddress_IsNotScanned()
		{
			// Without exclusions the address answers as lab-printer, so the empty result after
			// excluding it shows that the exclusion alone removed it.
			var job = new TopologyJob { Ips = new List<string> { "10.20.0.9" }, Credentials = new List<Credential> { new SnmpCommunity { Id = 1, Community = "public" } } };
			Assert.Equal("lab-printer", Scan(job).Nodes.Single().SysName);

			job.ExcludeIps = new List<string> { "10.20.0.9" };
			Assert.Empty(Scan(job).Nodes);
		}

		[Fact]
		public void Snmpv3CredentialWithAnUnknownHash_IsRefused()
		{
			var job = new TopologyJob { Ips = new List<string> { "10.20.0.2" } };
			// An SNMPv3 credential with hash value 7 must make the scan throw
			// ArgumentOutOfRangeException.
			job.Credentials = new List<Credential> { V3((SnmpCredentialHash)7) };
			Assert.Throws<ArgumentOutOfRangeException>(() => Scan(job));
		}

		[Fact]
		public void Ipv6Subnet_IsRefused()
		{
			// An IPv6 subnet is rejected with NotSupportedException rather than scanned.
			var job = new TopologyJob { Subnets = new List<Subnet> { new Subnet { Address = "fd00::", CIDR = 64 } } };
			Assert.Throws<NotSupportedException>(() => Scan(job));
		}
	}
}
