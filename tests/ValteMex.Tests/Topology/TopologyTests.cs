/*
 * Tests the topology helpers: SubnetHelper's expansion of text into IPv4 addresses, its mask, CIDR
 * and range checks, an object type factory over the shape types declared here,
 * GenericServiceContainer, IpAddressRange with IPv4AddressComparer, map version comparison, and
 * data contract round trips of TopologyJob and TopologyResult. ShapeProvider supplies type names
 * as identifiers and accepts types assignable to IShape. ShapeFactory passes that provider to
 * ObjectTypeFactoryBase and exposes its shared instance. The shapes are arranged so the factory's
 * type list is expected to hold Square alone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.Orion.Topology.Common;
using ValteMex.Orion.Topology.Common.CodeStructures;
using ValteMex.Orion.Topology.Common.CodeStructures.ObjectTypeFactory;
using ValteMex.Orion.Topology.Common.Helpers;
using Xunit;
using OrionSubnet = ValteMex.Orion.Core.Models.Discovery.Subnet;

namespace ValteMex.Tests.Topology
{
	public interface IShape { }
	public class Square : IShape { }
	/// <summary>
	/// The abstract type and Circle, whose only constructor takes an argument, implement IShape yet
	/// are expected to be left out of the factory's types.
	/// </summary>
	public abstract class AbstractShape : IShape { }
	public class Circle : IShape { public Circle(int radius) { } }

	public class ShapeProvider : ObjectTypeProviderBase
	{
		/// <summary>
		/// Identifiers are plain type names. T2 finds Square with both SQUARE and square, so lookup
		/// ignores case.
		/// </summary>
		protected override string GetTypeIdentifier(Type type) => type.Name;
		protected override bool IsSupportedType(Type type) => typeof(IShape).IsAssignableFrom(type);
	}

	public class ShapeFactory : ObjectTypeFactoryBase<ShapeFactory>
	{
		public ShapeFactory() : base(new ShapeProvider()) { }
		/// <summary>
		/// T2 checks that two reads of Instance give the same object.
		/// </summary>
		public static IObjectTypeFactory Instance => _GetInstance();
	}

	public class TopologyTests
	{
		[Fact]
		public void T1_SubnetHelperExpandsTextOfAddressesRangesSubnetsAndHosts()
		{
			// Each entry is a range, CIDR block, single address or host name. The /33 block and
			// the free text add nothing, and the /32 and /31 blocks give no hosts.
			var ips = SubnetHelper.GetAllIPsFromText(new[] { "10.0.0.9-10.0.0.11", "192.168.1.8/30", "172.16.0.1", "localhost", "10.1.1.1/32", "10.1.1.2/31", "1.2.3.4/33", "not a host" });
			// Single addresses and resolved host names come first, then range members, then subnet
			// hosts. The /30 block gives its two usable hosts, .9 and .10, without the network and
			// broadcast addresses.
			Assert.Equal(new[] { "172.16.0.1", "127.0.0.1", "10.0.0.9", "10.0.0.10", "10.0.0.11", "192.168.1.9", "192.168.1.10" }, ips);
			Assert.Equal(new[] { "10.0.0.255", "10.0.1.0" }, SubnetHelper.GetAllIPsFromIPRanges(new[] { new ValteMex.Orion.Core.Models.Discovery.IPAddressRange { RangeBegin = "10.0.0.255", RangeEnd = "10.0.1.0" } }));
			// Full and /31 masks have no usable hosts, so none of these subnets gives an address.
			Assert.Empty(SubnetHelper.GetAllIPsFromSubnets(new[] { new OrionSubnet("10.1.1.1", "255.255.255.255"), new OrionSubnet("10.1.1.2", "255.255.255.254"), new OrionSubnet("0.0.0.0", "255.255.255.255") }));
		}

		[Fact]
		public void SubnetHelperMaskConversionsAndChecks()
		{
			// /20 sets 20 bits: the third octet is 11110000, which is 240.
			Assert.Equal("255.255.240.0", SubnetHelper.CidrToDecimalMask(20));
			Assert.Equal("255.255.255.0", SubnetHelper.CidrToDecimalMask(24));
			Assert.Equal("0.0.0.0", SubnetHelper.CidrToDecimalMask(0));
			// Prefixes above 32 are rejected with an argument error.
			Assert.Throws<ArgumentException>(() => SubnetHelper.CidrToDecimalMask(33));
			Assert.Equal(20u, SubnetHelper.SubnetToCIDR("255.255.240.0"));
			Assert.Equal(32u, SubnetHelper.SubnetToCIDR("255.255.255.255"));
			// The leading zero in /08 is accepted and normalized to /8 in the out value.
			Assert.True(SubnetHelper.IsCidrNotation("10.0.0.0/08", out var cidr));
			Assert.Equal("10.0.0.0/8", cidr);
			Assert.False(SubnetHelper.IsCidrNotation("10.0.0.0/33", out cidr));
			Assert.False(SubnetHelper.IsCidrNotation("10.0.0.0/-8", out cidr));
			// IPv6 text is not accepted as CIDR notation.
			Assert.False(SubnetHelper.IsCidrNotation("2001:db8::/32", out cidr));
			Assert.False(SubnetHelper.IsCidrNotation("10.0.0.0", out cidr));
			// Surrounding spaces are trimmed, and a one-address range whose ends are equal is
			// valid.
			Assert.True(SubnetHelper.IsIpRange(" 10.0.0.1-10.0.0.1 ", out var range));
			Assert.Equal("10.0.0.1-10.0.0.1", range);
			// A range whose end is below its start is refused.
			Assert.False(SubnetHelper.IsIpRange("10.0.1.0-10.0.0.255", out range));
			Assert.False(SubnetHelper.IsIpRange("10.0.0.1-host", out range));
			Assert.True(SubnetHelper.IsRangeCorrect("9.0.0.1", "10.0.0.0"));
			// A /30 mask passes and /31 fails, in line with GetIPCount giving 0 usable hosts for
			// /31.
			Assert.True(SubnetHelper.ValidateSubnetIPRange("10.0.0.0", "255.255.255.252"));
			Assert.False(SubnetHelper.ValidateSubnetIPRange("10.0.0.0", "255.255.255.254"));
			Assert.False(SubnetHelper.ValidateSubnetIPRange("10.0.0.0", "bad"));
			Assert.False(SubnetHelper.ValidateSubnetIPRange("", "255.0.0.0"));
			// Mixing an IPv6 and an IPv4 bound throws.
			Assert.Throws<InvalidOperationException>(() => SubnetHelper.ValidateIpRange(IPAddress.IPv6Loopback, IPAddress.Loopback));
			SubnetHelper.GetStartEndAddressForSubnet(new OrionSubnet("200.1.2.77", "255.255.255.192"), out var start, out var end);
			Assert.Equal(new[] { "200.1.2.65", "200.1.2.126" }, new[] { start.ToString(), end.ToString() });
			// /24 has 256 addresses minus network and broadcast, which is 254.
			Assert.Equal(254, SubnetHelper.GetIPCount("255.255.255.0"));
			Assert.Equal(0, SubnetHelper.GetIPCount("255.255.255.254"));
			// /21 (2048 addresses) counts as huge and /22 (1024) does not, so the limit lies
			// between them; the all-zero mask is huge too.
			Assert.True(SubnetHelper.IsHugeSubnet(new OrionSubnet("10.0.0.0", "255.255.248.0")));
			Assert.False(SubnetHelper.IsHugeSubnet(new OrionSubnet("10.0.0.0", "255.255.252.0")));
			Assert.True(SubnetHelper.IsHugeSubnet(new OrionSubnet("0.0.0.0", "0.0.0.0")));
			Assert.True(ValidationHelper.ValidateHostName("core-sw1.example.net"));
			// A four-part dotted text with a part over 255 is neither a valid host name nor a
			// valid IPv4 address.
			Assert.False(ValidationHelper.ValidateHostName("10.0.0.300"));
			Assert.False(ValidationHelper.ValidateIPv4("10.0.0.256"));
		}

		[Fact]
		public void T2_ObjectTypeFactoryCreatesLoadedImplementationsByIdentifier()
		{
			var factory = ShapeFactory.Instance;
			Assert.Same(factory, ShapeFactory.Instance);
			Assert.IsType<Square>(factory.CreateObjectInstance("SQUARE"));
			Assert.Equal(typeof(Square), factory.GetObjectTypeByName("square"));
			Assert.Equal(new[] { typeof(Square) }, factory.GetObjectTypes());
			// Circle is accepted by the provider but is not created. An empty or null identifier
			// gives null instead of throwing.
			Assert.Null(factory.CreateObjectInstance("Circle"));
			Assert.Null(factory.CreateObjectInstance(""));
			Assert.Null(factory.GetObjectTypeByName(null));
		}

		[Fact]
		public void T3_GenericServiceContainerKeysServicesByTypeArgument()
		{
			var container = new GenericServiceContainer();
			IShape shape = new Square();
			// AddService infers its type argument from the variable's static type IShape, so the
			// service is keyed by IShape and not by Square.
			container.AddService(shape);
			Assert.True(container.HasService<IShape>());
			// Lookup matches the exact key type, not the runtime type of the stored object.
			Assert.False(container.HasService<Square>());
			Assert.Same(shape, container.GetService<IShape>());
			container.RemoveService<IShape>();
			// After removal, a lookup gives null rather than throwing.
			Assert.Null(container.GetService<IShape>());
		}

		[Fact]
		public void T4_IpAddressRangeComparerAndMapVersions()
		{
			var range = new IpAddressRange("9.0.0.1", "10.0.0.1");
			// Ranges compare by value, not by reference.
			Assert.Equal(new IpAddressRange("9.0.0.1", "10.0.0.1"), range);
			Assert.NotEqual(new IpAddressRange("9.0.0.1", "10.0.0.2"), range);
			// A start above the end is an argument error, an unparsable end a format error, and an
			// empty start a null-argument error.
			Assert.Throws<ArgumentException>(() => new IpAddressRange("10.0.0.1", "9.0.0.1"));
			Assert.Throws<FormatException>(() => new IpAddressRange("10.0.0.1", "host"));
			Assert.Throws<ArgumentNullException>(() => new IpAddressRange("", "10.0.0.1"));
			var sorted = new[] { "10.0.0.1", "9.255.0.1", "10.0.0.0" }.Select(IPAddress.Parse).OrderBy(a => a, new IPv4AddressComparer());
			Assert.Equal(new[] { "9.255.0.1", "10.0.0.0", "10.0.0.1" }, sorted.Select(a => a.ToString()));
			// Versions compare part by part as numbers. 2 is less than 10, so 1.2 is older than
			// 1.10, and the extra part makes 2.0.1 newer than 2.0.
			Assert.Equal(VersionCheckResult.Older, MapVersionHelper.CompareMapVersions("1.2", "1.10"));
			Assert.Equal(VersionCheckResult.Newer, MapVersionHelper.CompareMapVersions("2.0.1", "2.0"));
			Assert.Equal(VersionCheckResult.Equals, MapVersionHelper.CompareMapVersions("3.1", "3.1"));
			Assert.Throws<ArgumentException>(() => MapVersionHelper.CompareMapVersions("", "1.0"));
			Assert.Throws<FormatException>(() => MapVersionHelper.CompareMapVersions("1.x", "1.0"));
		}

		[Fact]
		public void MspTopologyJobAndResultSurviveDataContractRoundTrip()
		{
			// The job mixes both credential subtypes, so the round trip must keep each derived
			// type.
			var job = Collector.CollectorTests.DataContractRoundTrip(new TopologyJob
			{
				TopologyJobId = 4, Name = "site", HopCount = 2, IgnoreIcmpOnly = true,
				Subnets = new List<ValteMex.MSP.Topology.Models.Models.Subnet> { new ValteMex.MSP.Topology.Models.Models.Subnet { Address = "10.0.0.0", CIDR = 24 } },
				Ranges = new List<IpRange> { new IpRange { Start = "10.1.0.1", End = "10.1.0.9" } },
				Ips = new List<string> { "10.2.0.1" },
				Credentials = new List<Credential> { new SnmpCommunity { Community = "public", Id = 1, Enabled = true }, new WmiCredential { UserName = "ops" } }
			});
			Assert.Equal(2, job.HopCount);
			Assert.True(job.IgnoreIcmpOnly);
			// IgnoreBridgeTable was never set and stays null through the round trip.
			Assert.Null(job.IgnoreBridgeTable);
			Assert.Equal(24u, job.Subnets.Single().CIDR);
			Assert.Equal("10.1.0.9", job.Ranges.Single().End);
			Assert.Equal("public", Assert.IsType<SnmpCommunity>(job.Credentials[0]).Community);
			Assert.Equal("ops", Assert.IsType<WmiCredential>(job.Credentials[1]).UserName);
			// Kind is read from the copy, so it follows the deserialized subtype.
			Assert.Equal(CredentialType.WmiCredential, job.Credentials[1].Kind);

			var result = Collector.CollectorTests.DataContractRoundTrip(new TopologyResult
			{
				Nodes = new List<DiscoveredNode> { new DiscoveredNode { Id = 1, Ip = "10.0.0.1", Roles = new List<DiscoveredRole> { DiscoveredRole.Router } } },
				Interfaces = new List<DiscoveredInterface> { new DiscoveredInterface { NodeId = 1, InterfaceIndex = 3 } },
				Connections = new List<DiscoveredConnection> { new DiscoveredConnection { SourceNodeId = 1, MappedNodeId = 2, BaseSubnet = new ValteMex.MSP.Topology.Models.Models.Subnet { Address = "10.0.0.0", CIDR = 30 } } }
			});
			Assert.Equal(DiscoveredRole.Router, Assert.Single(result.Nodes.Single().Roles));
			Assert.Equal(3, result.Interfaces.Single().InterfaceIndex);
			Assert.Equal(30u, result.Connections.Single().BaseSubnet.CIDR);
		}
	}
}
