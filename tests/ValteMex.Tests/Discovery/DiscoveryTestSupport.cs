using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using ValteMex.Orion.Common;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Stubs.VCenter;
using ValteMex.VIM.DiscoveryPlugin;
using Xunit;

namespace ValteMex.Tests.Discovery
{
	/// <summary>
	/// The discovery engine's and the Orion server's part for the discovery tests: the Orion database,
	/// the vCenter stand-in, job descriptions, contexts and endpoints.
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

		public static string OutputDir
		{
			get { return Path.GetDirectoryName(new Uri(typeof(DiscoveryTestSupport).Assembly.CodeBase).LocalPath); }
		}

		/// <summary>
		/// The Orion database of the test run, shared with the VMware tests (each test uses IDs of its own).
		/// </summary>
		public static void EnsureDatabase()
		{
			VMware.VMwareTestSupport.EnsureDatabase();
		}

		public static object Sql(string sql, params object[] values)
		{
			EnsureDatabase();
			using (SqlCommand command = SqlHelper.GetTextCommand(sql))
			{
				for (int i = 0; i < values.Length; i++)
					command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
				return SqlHelper.ExecuteScalar(command);
			}
		}

		public static int NewId()
		{
			EnsureDatabase();
			lock (random)
				return random.Next(100000, int.MaxValue);
		}

		public static int FreePort()
		{
			var listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			int port = ((IPEndPoint)listener.LocalEndpoint).Port;
			listener.Stop();
			return port;
		}

		public static VCenterServer StartVCenter(string inventory)
		{
			var server = new VCenterServer(Path.Combine(OutputDir, "inventories", inventory), FreePort());
			server.Start();
			return server;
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
