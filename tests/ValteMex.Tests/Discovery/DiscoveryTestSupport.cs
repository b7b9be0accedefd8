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

namespace ValteMex.Tests.Discovery
{
	/// <summary>
	/// The discovery engine's and the Orion server's part for the discovery tests: the Orion database,
	/// the vCenter stand-in, job descriptions, contexts and endpoints.
	/// </summary>
	internal static class DiscoveryTestSupport
	{
		private static readonly object sync = new object();
		private static readonly Random random = new Random();

		public static string OutputDir
		{
			get { return Path.GetDirectoryName(new Uri(typeof(DiscoveryTestSupport).Assembly.CodeBase).LocalPath); }
		}

		/// <summary>
		/// Points VALTEMEX_ORION_DB at a database made from the schema file, unless it is set already
		/// (the tests of other areas share it, so each test uses IDs of its own).
		/// </summary>
		public static void EnsureDatabase()
		{
			lock (sync)
			{
				if (!string.IsNullOrEmpty(Environment.GetEnvironmentVariable(SqlHelper.DatabaseSetting)))
					return;
				string path = Path.Combine(Path.GetTempPath(), "valtemex-discovery-tests-" + Guid.NewGuid().ToString("N") + ".db");
				File.Create(path).Dispose();
				Environment.SetEnvironmentVariable(SqlHelper.DatabaseSetting, path);
				string schema = string.Join("\n", File.ReadAllLines(Path.Combine(OutputDir, "OrionDatabase.sql")).Where(line => !line.StartsWith("--")));
				SqlHelper.ExecuteNonQuery(SqlHelper.GetTextCommand(schema));
			}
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
}
