/*
 * Runs Hyper-V detection and then, when it accepts the endpoint, Hyper-V inventory against the
 * sample WMI repository. The tests check which endpoints get the Hyper-V feature and which guest
 * addresses become new endpoints. The class shares the WMI repository collection with the poller
 * tests, so the repository folder fixture exists before any discovery reads it.
 */
using System.Linq;
using System.Net;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Enums;
using ValteMex.Orion.Discovery.Contract.Protocols;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Activities;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;

namespace ValteMex.Tests.Discovery
{
	// the HyperV tests' repository folder (stubs/Wmi's sample files), which VALTEMEX_WMI_REPOSITORY names
	[Collection("WMI repository")]
	public class HyperVDiscoveryTests
	{
		/// <summary>
		/// Builds an endpoint with a WMI context whose settings target the same address; without
		/// such a context detection reports NotSupported, as the noWmi case shows.
		/// </summary>
		private static DiscoveredEndpoint WmiEndpoint(string address)
		{
			var endpoint = Endpoint(address);
			endpoint.Protocols.Add(new DiscoveredWmiContext { GlobalSettings = new GlobalSettingsBase(), Settings = new SettingsBase { TargetIP = IPAddress.Parse(address) } });
			return endpoint;
		}

		private static ActivityContext Discover(DiscoveredEndpoint endpoint, DiscoveryFlags flags = null)
		{
			// Detection and inventory share one context, so the guests the inventory finds land in
			// its NewEndPoints; the flags are passed on so a one-shot job can be tested.
			var context = Context(new HyperVDiscoveryPluginJobDescription(), flags);
			new HyperVDetection().Run(context, endpoint);
			var inventory = new HyperVInventory();
			if (inventory.ShouldExecute(endpoint))
				inventory.Run(context, endpoint);
			return context;
		}

		[Fact]
		public void A_hyper_v_host_gets_the_feature_and_its_guests_become_endpoints()
		{
			var endpoint = WmiEndpoint("127.0.0.1");
			var context = Discover(endpoint);

			Assert.NotNull(endpoint.GetFirstFeatureOfType<DiscoveredHyperVFeature>());
			// the link-local ones go by the test configuration's IgnoredIpAddrRegex
			Assert.Equal(new[] { "10.0.0.21", "2001:db8::21", "10.0.0.22" }, context.NewEndPoints.Select(e => e.IPAddress.ToString()));
			// Each guest endpoint must be forced into the next iteration with two hops left.
			Assert.All(context.NewEndPoints, e => Assert.True(e.ForceNextIteration && e.HopLeftCount == 2));
			Assert.All(endpoint.ActivityResults, r => Assert.Equal(DiscoveryOutcome.Success, r.Outcome));
		}

		[Fact]
		public void Other_endpoints_are_not_hyper_v_and_a_one_shot_job_adds_no_guests()
		{
			var noHyperV = WmiEndpoint("127.0.0.2");
			Assert.Empty(Discover(noHyperV).NewEndPoints);
			Assert.Equal(DiscoveryOutcome.NotSupported, noHyperV.ActivityResults.Single().Outcome);
			Assert.Empty(noHyperV.Features);

			// The same Hyper-V host also carrying an SNMP context gives an Info result and no
			// guests.
			var snmp = WmiEndpoint("127.0.0.1");
			snmp.Protocols.Add(new DiscoveredSnmpContext());
			Assert.Empty(Discover(snmp).NewEndPoints);
			Assert.Equal(DiscoveryOutcome.Info, snmp.ActivityResults.Single().Outcome);

			var noWmi = Endpoint("127.0.0.1");
			Discover(noWmi);
			Assert.Equal(DiscoveryOutcome.NotSupported, noWmi.ActivityResults.Single().Outcome);

			// A one-shot job still marks the host with the feature but must not add its guests.
			var oneShot = WmiEndpoint("127.0.0.1");
			Assert.Empty(Discover(oneShot, new DiscoveryFlags { IsOneShotDiscoveryJob = true }).NewEndPoints);
			Assert.NotNull(oneShot.GetFirstFeatureOfType<DiscoveredHyperVFeature>());
		}
	}
}
