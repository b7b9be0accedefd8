using System;
using System.Linq;
using System.Net;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.VIM.DiscoveryPlugin;
using Xunit;
using static ValteMex.Tests.VMware.VMwareTestSupport;

namespace ValteMex.Tests.Discovery
{
	/// <summary>
	/// The discovery engine's and the Orion server's part for the discovery tests: IDs and nodes in the
	/// Orion database, job descriptions, contexts and endpoints.
	/// </summary>
	internal static class DiscoveryTestSupport
	{
		/// <summary>
		/// The discovery tests run one at a time after the others: the plug-ins set up the process-wide service
		/// locator as they are constructed, and under Mono the first SOAP call in the test domain leaves
		/// ConfigurationManager.AppSettings empty (the Hyper-V tests read IgnoredIpAddrRegex there).
		/// </summary>
		public const string AloneCollection = "Alone";

		private static readonly Random random = new Random();

		/// <summary>
		/// A new ID in the Orion database of the test run, which the VMware tests share (each test uses IDs of its own).
		/// </summary>
		public static int NewId()
		{
			EnsureDatabase();
			lock (random)
				return random.Next(100000, int.MaxValue);
		}

		public static VimDiscoveryPluginJobDescription JobDescription(int port, params VimCredentials[] credentials)
		{
			var description = new VimDiscoveryPluginJobDescription { IsDiscoveryForVimEnabled = true, ProbeTimeout = 10000 };
			description.WebServiceURIs = new[] { new VimServiceUri { Id = 7, Uri = "http://{0}:" + port + "/sdk" } }.ToList();
			description.SelectedVmWareCredentials.AddRange(credentials);
			return description;
		}

		public static ActivityContext Context(object jobDescription, DiscoveryFlags flags = null)
		{
			return new ActivityContext(new DiscoveryConfigurationManager(new[] { jobDescription }), flags ?? new DiscoveryFlags());
		}

		/// <summary>A row of Orion's Nodes table with the given ObjectSubType.</summary>
		public static int OrionNode(string subType)
		{
			return Convert.ToInt32(Sql("INSERT INTO Nodes (Caption, ObjectSubType) VALUES ('node', @p0); SELECT last_insert_rowid();", subType));
		}

		public static DiscoveredEndpoint Endpoint(string address, int hops = 2)
		{
			return new DiscoveredEndpoint(address) { IPAddress = IPAddress.Parse(address), HopLeftCount = hops, IsAlive = true };
		}
	}

	[CollectionDefinition(DiscoveryTestSupport.AloneCollection, DisableParallelization = true)]
	public class AloneCollectionDefinition
	{
	}
}
