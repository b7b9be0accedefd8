/*
 * Runs VIM detection and, when it accepts the endpoint, VIM inventory against the VMware stub
 * server. The tests check which hosts and guest addresses become new endpoints and what address
 * data lands on the device features. Disabled scope extension, a failed login and a dead endpoint
 * are the cases that must add nothing.
 */
using System.Linq;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Activities;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;
using static ValteMex.Tests.VMware.VMwareTestSupport;

namespace ValteMex.Tests.Discovery
{
	[Collection(DiscoveryTestSupport.AloneCollection)]
	public class VimInventoryTests
	{
		/// <summary>
		/// Detection, then the inventory step when it accepts the endpoint, as the engine runs them.
		/// </summary>
		private static ActivityContext Discover(string inventory, VimCredentials credentials, DiscoveredEndpoint endpoint, DiscoveryFlags flags = null)
		{
			// Both steps run inside the using block, so the stub server is still listening when
			// inventory runs after detection.
			using (var server = StartServer(inventory))
			{
				var context = Context(JobDescription(server.Port, credentials), flags);
				new VimDetection().Run(context, endpoint);
				var inventoryStep = new VimInventory();
				if (inventoryStep.ShouldExecute(endpoint))
					inventoryStep.Run(context, endpoint);
				return context;
			}
		}

		private static readonly VimCredentials Administrator = new VimCredentials { Id = 3, Login = "administrator@vsphere.local", Password = "vc-secret" };
		private static readonly VimCredentials Root = new VimCredentials { Id = 2, Login = "root", Password = "esx-secret" };

		[Fact]
		public void A_vcenter_adds_its_hosts_and_the_addresses_of_its_guests()
		{
			var context = Discover("vcenter.xml", Administrator, Endpoint("127.0.0.1", 3));

			var added = context.NewEndPoints.Select(e => e.IPAddress.ToString()).ToList();
			// The two hosts come first and then the guests' addresses, so NewEndPoints[0] and [1]
			// below are the hosts.
			Assert.Equal(new[] { "127.0.0.11", "127.0.0.12", "127.0.1.21", "127.0.1.22", "127.0.3.22" }, added);
			Assert.All(context.NewEndPoints, e => Assert.True(e.ForceNextIteration && e.HopLeftCount == 3));
			var host = context.NewEndPoints[0].GetFirstFeatureOfType<VMwareVSphereDevice>();
			Assert.Equal(true, host.IsESX);
			// A host found through a vCenter records the vCenter's address and is marked as
			// already expanded.
			Assert.Equal("127.0.0.1", host.ParentVcenterIP);
			Assert.True(host.SubItemsAlreadyGenerated);
			// The host has two addresses, but only the first counts as a console address.
			Assert.Equal(new[] { "127.0.0.11", "127.0.2.11" }, host.IpAddresses);
			Assert.Equal("127.0.0.11", host.IpAddressesForConsole.Single().ToString());
			// the second host has no console adapter: its kernel adapter's address stands for it
			Assert.Empty(context.NewEndPoints[1].GetFirstFeatureOfType<VMwareVSphereDevice>().IpAddressesForConsole);
		}

		[Fact]
		public void An_esx_host_gets_its_addresses_and_adds_its_guests_unless_the_scope_must_not_grow()
		{
			var endpoint = Endpoint("127.0.0.1");
			var context = Discover("esx.xml", Root, endpoint);
			// The ESX host's own address is recorded on its device.
			Assert.Equal(new[] { "127.0.0.1" }, endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>().IpAddresses);
			// The guests' addresses include an IPv6 link-local one, and it stays in the list.
			Assert.Equal(new[] { "127.0.1.1", "fe80::250:56ff:fe00:1", "127.0.1.2" }, context.NewEndPoints.Select(e => e.IPAddress.ToString()));

			endpoint = Endpoint("127.0.0.1");
			// With scope extension disabled the host still gets its addresses, but no guest
			// becomes an endpoint.
			context = Discover("esx.xml", Root, endpoint, new DiscoveryFlags { DisableScopeExtension = true });
			Assert.Equal(new[] { "127.0.0.1" }, endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>().IpAddresses);
			Assert.Empty(context.NewEndPoints);

			// Through a vCenter, disabled scope extension holds back the hosts as well as the
			// guests.
			context = Discover("vcenter.xml", Administrator, Endpoint("127.0.0.1"), new DiscoveryFlags { DisableScopeExtension = true });
			Assert.Empty(context.NewEndPoints);
		}

		[Fact]
		public void Endpoints_without_login_or_alive_false_are_not_inventoried()
		{
			// A wrong password connects without logging in, so inventory adds nothing.
			var context = Discover("esx.xml", new VimCredentials { Id = 1, Login = "root", Password = "wrong" }, Endpoint("127.0.0.1"));
			Assert.Empty(context.NewEndPoints);

			var dead = Endpoint("127.0.0.1");
			dead.IsAlive = false;
			// An endpoint marked not alive is refused by ShouldExecute, which still records one
			// Failure result on it.
			Assert.False(new VimInventory().ShouldExecute(dead));
			Assert.Equal(Orion.Discovery.Contract.Enums.DiscoveryOutcome.Failure, dead.ActivityResults.Single().Outcome);
		}
	}
}
