/*
 * Tests the VMware plugin's duplicate detector and merge object on endpoints that carry a
 * VMwareVSphereDevice feature: which endpoint wins when addresses overlap, and how the merge
 * combines address lists.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;

namespace ValteMex.Tests.Discovery
{
	[Collection(DiscoveryTestSupport.AloneCollection)]
	public class DeduplicationTests
	{
		/// <summary>
		/// All addresses go in both as text and parsed; the console list only parsed.
		/// </summary>
		private static VMwareVSphereDevice Device(string[] all, string[] console)
		{
			return new VMwareVSphereDevice
			{
				IpAddresses = all.ToList(),
				IpAddressesValid = all.Select(IPAddress.Parse).ToList(),
				IpAddressesForConsole = console.Select(IPAddress.Parse).ToList()
			};
		}

		[Fact]
		public void An_esx_console_endpoint_wins_over_an_endpoint_sharing_its_address_and_keeps_its_addresses()
		{
			var plugin = new VimDiscoveryPlugin();
			var detector = plugin.CreateDetectors().Single();
			var merge = plugin.CreateMergeObjects().Single();

			var host = Endpoint("127.0.0.11");
			host.Features.Add(Device(new[] { "127.0.0.11", "127.0.2.11" }, new[] { "127.0.0.11" }));
			var kernel = Endpoint("127.0.2.11");
			kernel.Features.Add(Device(new[] { "127.0.2.11", "127.0.4.11" }, new string[0]));

			// host lists kernel's address and has a console address, so kernel counts as its
			// duplicate but not the reverse; an unrelated endpoint gives no verdict (null), while
			// two endpoints with one address match.
			Assert.Equal(true, detector.IsDuplicate(host, kernel).IsDuplicate);
			Assert.Equal(false, detector.IsDuplicate(kernel, host).IsDuplicate);
			Assert.Null(detector.IsDuplicate(host, Endpoint("127.0.9.9")).IsDuplicate);
			Assert.Equal(true, detector.IsDuplicate(Endpoint("127.0.9.9"), Endpoint("127.0.9.9")).IsDuplicate);

			merge.Migrate(host, kernel);
			var merged = host.GetFirstFeatureOfType<VMwareVSphereDevice>();
			Assert.Equal(new[] { "127.0.2.11", "127.0.4.11", "127.0.0.11" }, merged.IpAddresses);
			Assert.Equal(new[] { "127.0.2.11", "127.0.4.11", "127.0.0.11" }, merged.IpAddressesValid.Select(ip => ip.ToString()));
			Assert.Equal(new[] { "127.0.0.11" }, merged.IpAddressesForConsole.Select(ip => ip.ToString()));

			// an endpoint without the feature takes the source's feature as it is
			var bare = Endpoint("127.0.2.11");
			merge.Migrate(bare, kernel);
			Assert.Same(kernel.GetFirstFeatureOfType<VMwareVSphereDevice>(), bare.GetFirstFeatureOfType<VMwareVSphereDevice>());
		}
	}
}
