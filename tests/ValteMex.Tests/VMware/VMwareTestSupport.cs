/*
 * Supports the VMware tests by starting a VCenterServer from an inventory, creating a database
 * when none is configured, running parameterised scalar SQL against it, and compiling a small
 * plug-in assembly from embedded source. One lock guards two once-per-process flags, so database
 * setup and the plug-in build each run at most once. Sql calls EnsureDatabase first, so
 * VALTEMEX_ORION_DB is set before SqlHelper runs. StartServer picks its port through FreePort, and
 * SdkUrl builds the endpoint from that server's port.
 */
using System;
using System.CodeDom.Compiler;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Microsoft.CSharp;
using Mono.Data.Sqlite;
using ValteMex.Orion.Common;
using ValteMex.Stubs.VCenter;

namespace ValteMex.Tests.VMware
{
	/// <summary>
	/// Starts the VCenter stand-in, prepares the Orion database and builds the test plug-in.
	/// </summary>
	internal static class VMwareTestSupport
	{
		/// <summary>
		/// One lock serves both EnsureDatabase and BuildPlugin, so each flag is read and set
		/// atomically even when tests run in parallel.
		/// </summary>
		private static readonly object sync = new object();
		private static bool databaseReady;

		public static string OutputDir
		{
			// CodeBase is a file URI, so it is turned into a local path before taking its
			// directory; inventories, the schema script and the contract DLLs are all read from
			// this folder.
			get { return Path.GetDirectoryName(new Uri(typeof(VMwareTestSupport).Assembly.CodeBase).LocalPath); }
		}

		/// <summary>
		/// Starts a stand-in on a free port of 127.0.0.1 with the given inventory file of stubs/VCenter/inventories or XML text.
		/// </summary>
		public static VCenterServer StartServer(string inventory)
		{
			// Text starting with "<" is treated as XML and written to a new temp file; anything
			// else is a file name, so "a.xml" becomes OutputDir/inventories/a.xml.
			string file = inventory.StartsWith("<") ? Path.GetTempFileName() : Path.Combine(OutputDir, "inventories", inventory);
			if (inventory.StartsWith("<"))
				File.WriteAllText(file, inventory);
			var server = new VCenterServer(file, FreePort());
			server.Start();
			return server;
		}

		public static int FreePort()
		{
			// Port 0 makes the OS choose an unused loopback port; the listener is stopped at once
			// so the number can be passed to the server.
			var probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			int port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			return port;
		}

		public static string SdkUrl(this VCenterServer server)
		{
			// Builds the loopback address with the server's port and the /sdk path.
			return string.Format("http://127.0.0.1:{0}/sdk", server.Port);
		}

		/// <summary>
		/// Points VALTEMEX_ORION_DB at a database made from the schema file, unless it is set already.
		/// </summary>
		public static void EnsureDatabase()
		{
			lock (sync)
			{
				// The flag is set even when the variable was already present, so a preset database
				// is never replaced.
				if (databaseReady)
					return;
				if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("VALTEMEX_ORION_DB")))
				{
					// GUID format "N" gives 32 hex digits without hyphens, so each process gets
					// its own file.
					string path = Path.Combine(Path.GetTempPath(), "valtemex-vmware-tests-" + Guid.NewGuid().ToString("N") + ".db");
					using (var connection = new SqliteConnection("Data Source=" + path + ";Version=3"))
					{
						connection.Open();
						using (var command = connection.CreateCommand())
						{
							// The whole schema script is run as a single command.
							command.CommandText = File.ReadAllText(Path.Combine(OutputDir, "OrionDatabase.sql"));
							command.ExecuteNonQuery();
						}
					}
					// Setting the variable here affects only this process and whatever it starts.
					Environment.SetEnvironmentVariable("VALTEMEX_ORION_DB", path);
				}
				databaseReady = true;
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

		/// <summary>
		/// TestPolling returns the AppDomain's friendly name and the node ID joined by "|" as UTF-8
		/// bytes; FailingPolling always throws; both processors write the result bytes to a temp
		/// file named module-nodeId.processed.
		/// </summary>
		private const string PluginSource = @"
using System; using System.IO; using System.Text; using ValteMex.VIM.Contract;
[ClassName(""Datastore"")] public class Datastore { [PropertyName(""summary.capacity"")] public long Capacity { get; set; } }
public class TestPolling : VimVmwarePollingExtension {
  public override string ModuleName { get { return ""TestPolling""; } }
  public override Type[] GetPolledEntities() { return new[] { typeof(Datastore) }; }
  public override VmwarePollingExtensionResult Poll(VmwarePollingJobContext context) {
    return new VmwarePollingExtensionResult { ModuleName = ModuleName, Result = Encoding.UTF8.GetBytes(AppDomain.CurrentDomain.FriendlyName + ""|"" + context.NodeID) }; } }
public class FailingPolling : VimVmwarePollingExtension {
  public override string ModuleName { get { return ""FailingPolling""; } }
  public override VmwarePollingExtensionResult Poll(VmwarePollingJobContext context) { throw new InvalidOperationException(""poll failed""); } }
public static class Output {
  public static void Write(string module, VmwareJobResultContext context, VmwarePollingExtensionResult result) {
    File.WriteAllBytes(Path.Combine(Path.GetTempPath(), module + ""-"" + context.NodeId + "".processed""), result.Result); } }
public class FirstProcessor : VimVmwareResultProcessor { public override string ModuleName { get { return ""VMwareTestFirst""; } }
  public override void ProcessPollingResult(VmwareJobResultContext c, VmwarePollingExtensionResult r) { Output.Write(ModuleName, c, r); } }
public class SecondProcessor : VimVmwareResultProcessor { public override string ModuleName { get { return ""VMwareTestSecond""; } }
  public override void ProcessPollingResult(VmwareJobResultContext c, VmwarePollingExtensionResult r) { Output.Write(ModuleName, c, r); } }
";

		private static bool pluginBuilt;

		/// <summary>
		/// Compiles the test plug-in VMwareTestJobExtension.dll into the test output folder, where the loaders look for it.
		/// </summary>
		public static void BuildPlugin()
		{
			lock (sync)
			{
				if (pluginBuilt)
					return;
				var parameters = new CompilerParameters { OutputAssembly = Path.Combine(OutputDir, "VMwareTestJobExtension.dll") };
				parameters.ReferencedAssemblies.Add("System.dll");
				parameters.ReferencedAssemblies.Add(Path.Combine(OutputDir, "ValteMex.VIM.Contract.dll"));
				parameters.ReferencedAssemblies.Add(Path.Combine(OutputDir, "ValteMex.VIM.Common.dll"));
				CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromSource(parameters, PluginSource);
				// The compiler output is joined into the message, and pluginBuilt stays false, so
				// a later call tries again.
				if (results.Errors.HasErrors)
					throw new InvalidOperationException(string.Join(Environment.NewLine, results.Output));
				pluginBuilt = true;
			}
		}
	}
}
