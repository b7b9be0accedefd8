/*
 * Runs a VIM or Hyper-V discovery plug-in from start to finish against one address and the Orion
 * database. A job description comes from the plug-in, and detection and inventory activities run
 * on the address and then on the endpoints they add. VIM results are also deduplicated.
 * StoreProcessImport then numbers the endpoints, converts them to a profile result, stores it and
 * loads it back, and builds a Core result with one discovered node and three pollers per endpoint.
 * It post-processes both results together, inserts or updates Orion Nodes rows and calls the
 * plug-in's import. Each command passes a callback that prints what its import left behind.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using ValteMex.Orion.Common;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.DiscoveryPlugin;
using ValteMex.Orion.Discovery.Contract.Interfaces;
using ValteMex.Orion.Discovery.Contract.Protocols;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.Common.Configuration;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Data;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Model;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the VIM discovery plug-ins (006): the example does the discovery engine's part (job
	/// description, detection and inventory passes, deduplication) and the Orion server's part (profile
	/// result, store and load, post-processing, Core's node import, the plug-in's import) on the Orion
	/// database that VALTEMEX_ORION_DB names.
	/// </summary>
	internal static class DiscoveryCommands
	{
		/// <summary>
		/// The result is stored and loaded back under this one profile ID, so the two calls must
		/// use the same value.
		/// </summary>
		private const int ProfileId = 1;

		/// <summary>
		/// vim-discovery &lt;address&gt; &lt;credential id&gt;: builds a VIM job for one vSphere
		/// credential, discovers and deduplicates, then imports and reports the import indication
		/// published during this run.
		/// </summary>
		public static int VimDiscovery(string[] args)
		{
			long credentialId;
			IPAddress address;
			// Exactly two arguments are accepted; a second argument that is not a long integer, or
			// a first that is not an IP address, ends in Usage with exit code 2.
			if (args.Length != 2 || !IPAddress.TryParse(args[0], out address) || !long.TryParse(args[1], out credentialId))
				return Usage("vim-discovery <address> <credential id>");

			var plugin = new VimDiscoveryPlugin();
			var configuration = new DiscoveryConfigurationBase();
			// Discovery for VIM is switched on with only the given credential ID selected; the job
			// description printed below shows the credentials and web service URIs that came out
			// of this configuration.
			configuration.PluginConfigurations.Add(new VimDiscoveryPluginConfiguration { IsDiscoveryForVimEnabled = true, SelectedVmWareCredentials = { credentialId } });
			// The cast expects this plug-in's GetJobDescription to return its own job type; any
			// other type would throw InvalidCastException.
			var job = (VimDiscoveryPluginJobDescription)plugin.GetJobDescription(configuration);
			Console.WriteLine("Job description: credentials [{0}], URIs [{1}], probe timeout {2}",
				string.Join(", ", job.SelectedVmWareCredentials.Select(c => c.Id + " " + c.Login)),
				string.Join(", ", job.WebServiceURIs.Select(u => u.Id + " " + u.Uri)), job.ProbeTimeout);

			// the newest indication before this run: only a later one is this run's
			object lastIndication = Scalar("SELECT IFNULL(MAX(IndicationID), 0) FROM Indications");
			List<DiscoveredEndpoint> endpoints = Discover(plugin, job, address);
			Deduplicate(plugin, endpoints);
			// VIM nodes are written with polling method SNMP as their ObjectSubType; the callback
			// runs only after the plug-in's import.
			return StoreProcessImport(plugin, endpoints, "SNMP", () =>
			{
				// Only an indication with an ID above the maximum read before discovery counts, so
				// one left by an earlier run is not reported; the newest one is taken.
				using (SqlCommand command = SqlHelper.GetTextCommand("SELECT Properties FROM Indications WHERE IndicationType = 'DISCOVERY_IMPORT_VIM_INDICATION' AND IndicationID > @last ORDER BY IndicationID DESC LIMIT 1"))
				{
					command.Parameters.AddWithValue("@last", lastIndication);
					object indication = SqlHelper.ExecuteScalar(command);
					// ExecuteScalar gives null when no row matches, and the text with the {0}
					// placeholder is used only when a row exists.
					Console.WriteLine(indication == null ? "No DISCOVERY_IMPORT_VIM_INDICATION published" : "Indication DISCOVERY_IMPORT_VIM_INDICATION: {0}", indication);
				}
			});
		}

		/// <summary>
		/// hyperv-discovery &lt;address&gt;: discovers with the Hyper-V plug-in's job for an empty
		/// configuration, skips deduplication and imports with polling method WMI.
		/// </summary>
		public static int HyperVDiscovery(string[] args)
		{
			IPAddress address;
			if (args.Length != 1 || !IPAddress.TryParse(args[0], out address))
				return Usage("hyperv-discovery <address>");

			var plugin = new HyperVDiscoveryPlugin();
			var job = plugin.GetJobDescription(new DiscoveryConfigurationBase());
			List<DiscoveredEndpoint> endpoints = Discover(plugin, job, address);
			return StoreProcessImport(plugin, endpoints, "WMI", () =>
			{
				// Only endpoints carrying the Hyper-V feature are reported. For each, the Orion
				// node with the same IP_Address is looked up after the import and its VIM host is
				// fetched; "none" is printed when there is no node or no host.
				foreach (var node in endpoints.Where(e => e.GetFirstFeatureOfType<DiscoveredHyperVFeature>() != null))
				{
					var host = ServiceLocatorHost(OrionNodeOf(node.IPAddress));
					Console.WriteLine("Host of Orion node {0}: {1}", OrionNodeOf(node.IPAddress), host == null ? "none" : string.Format("ID {0}, {1}, {2}, {3}, {4}", host.ID, host.Platform, host.HostStatus, host.ManagedStatus, host.PollingMethod));
				}
				// Scalar gives null when VIM_Notifications has no such row, and null prints as
				// empty text.
				Console.WriteLine("New Hyper-V hosts notification: {0}", Scalar("SELECT NewNodesCount FROM VIM_Notifications WHERE Platform = 1"));
			});
		}

		/// <summary>
		/// The engine's passes: detection then inventory on the endpoint, then on the endpoints they added.
		/// </summary>
		private static List<DiscoveredEndpoint> Discover(IDiscoveryPlugin plugin, object job, IPAddress address)
		{
			// One context holds the job and collects in NewEndPoints the endpoints the activities
			// add; it is shared by both passes.
			var context = new ActivityContext(new DiscoveryConfigurationManager(new[] { job }), new DiscoveryFlags());
			// The seed endpoint is marked alive and carries the address itself; the WMI context
			// added next lets the activities reach it without a prior scan.
			var first = new DiscoveredEndpoint(address.ToString()) { IPAddress = address, HopLeftCount = 1, IsAlive = true };
			// the engine found WMI answering on the address (for the Hyper-V plug-in; stubs/Wmi answers it)
			first.Protocols.Add(new DiscoveredWmiContext { GlobalSettings = new GlobalSettingsBase(), Settings = new SettingsBase { TargetIP = address } });
			var all = new List<DiscoveredEndpoint>();
			var pass = new List<DiscoveredEndpoint> { first };
			// There are at most two passes: pass 1 works on the seed and pass 2 on what pass 1
			// added. Endpoints added during pass 2 are printed but neither processed nor returned,
			// and the loop stops early when a pass adds nothing.
			for (int number = 1; number <= 2 && pass.Count > 0; number++)
			{
				Console.WriteLine("Pass {0}:", number);
				foreach (DiscoveredEndpoint endpoint in pass)
				{
					// For each endpoint, detection runs before inventory; every detection activity
					// runs, but an inventory step runs only when its ShouldExecute accepts the
					// endpoint.
					foreach (Activity activity in plugin.GetDetectionDefinitions())
						activity.Run(context, endpoint);
					foreach (var step in plugin.GetInventoryDefinitions())
					{
						if (step.ShouldExecute(endpoint))
							step.Run(context, endpoint);
					}
					Print(endpoint);
				}
				all.AddRange(pass);
				// NewEndPoints is copied before Clear, so the next pass starts only from this
				// pass's additions.
				pass = context.NewEndPoints.ToList();
				context.NewEndPoints.Clear();
				if (pass.Count > 0)
					Console.WriteLine("New endpoints:");
				pass.ForEach(Print);
			}
			return all;
		}

		/// <summary>
		/// Prints the endpoint and each activity result, then its vSphere service protocol, vSphere
		/// device feature and Hyper-V feature when present.
		/// </summary>
		private static void Print(DiscoveredEndpoint endpoint)
		{
			Console.WriteLine("  {0}", endpoint.ToText());
			foreach (ActivityResultBase result in endpoint.ActivityResults)
				Console.WriteLine("    {0}", result);
			var service = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
			if (service != null)
				Console.WriteLine("    vSphere service {0} (URI {1}): connected {2}, logged in {3}, credential {4} {5}",
					service.Uri, service.UriId, service.SuccessfullyConnected, service.SuccessfullyLogged, service.CredentialId, service.Username);
			var device = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
			// IsESX has three states: null prints unknown, true ESX and false vCenter; an empty
			// ParentVcenterIP prints as -.
			if (device != null)
				Console.WriteLine("    vSphere device: {0} {1} {2}, parent vCenter {3}, addresses [{4}]",
					device.IsESX == null ? "unknown" : device.IsESX.Value ? "ESX" : "vCenter", device.ProductName, device.ProductVersion,
					string.IsNullOrEmpty(device.ParentVcenterIP) ? "-" : device.ParentVcenterIP, string.Join(", ", device.IpAddresses));
			if (endpoint.GetFirstFeatureOfType<DiscoveredHyperVFeature>() != null)
				Console.WriteLine("    feature VIM.HyperV");
		}

		/// <summary>
		/// The engine keeps one of two endpoints the plug-in's detectors call duplicates, merging the other into it.
		/// </summary>
		private static void Deduplicate(VimDiscoveryPlugin plugin, List<DiscoveredEndpoint> endpoints)
		{
			// Detectors and merge objects are created once and reused for every pair.
			var detectors = plugin.CreateDetectors().ToList();
			var merges = plugin.CreateMergeObjects().ToList();
			// The loop walks a snapshot because sources are removed from the list inside it. For
			// duplicates A before B, A is visited first, merged into B and removed, so B stays and
			// A can no longer be a target. Comparing with true skips any answer that is not true.
			foreach (DiscoveredEndpoint source in endpoints.ToList())
			{
				DiscoveredEndpoint target = endpoints.FirstOrDefault(t => t != source && detectors.Any(d => d.IsDuplicate(t, source).IsDuplicate == true));
				if (target == null)
					continue;
				// Every merge object moves the source's data into the target before the source
				// leaves the list.
				merges.ForEach(m => m.Migrate(target, source));
				endpoints.Remove(source);
				Console.WriteLine("Duplicate {0} merged into {1}", source.ToText(), target.ToText());
			}
		}

		/// <summary>
		/// Shared tail of both commands. pollingMethod becomes the ObjectSubType of the Orion nodes
		/// written, and printImport runs last, after ImportResults. The method returns 0 whenever
		/// it completes.
		/// </summary>
		private static int StoreProcessImport(IDiscoveryPlugin plugin, List<DiscoveredEndpoint> endpoints, string pollingMethod, Action printImport)
		{
			// Node IDs 1..n follow list order (three endpoints get 1, 2, 3). The profile result,
			// Core's nodes and pollers, and the address lookup below all join on these numbers, so
			// they are set before conversion.
			for (int i = 0; i < endpoints.Count; i++)
				endpoints[i].SetNodeID(i + 1);
			// The cast expects the plug-in to implement IScheduledResultConvertor; the plug-in
			// converts the run into its profile result under ProfileId.
			var result = ((IScheduledResultConvertor)plugin).GetProfileResultFromDiscoveryRun(new DiscoveryRun(endpoints), new DiscoveryJobContext { ProfileId = ProfileId });
			var discovery = new DiscoveryResultBase();
			discovery.PluginResults.Add(result);
			plugin.StoreDiscoveryResult(discovery);
			PrintNodes("Stored profile result", result);
			// The copy loaded back by ProfileId, not the converted one, is what post-processing
			// and the import receive.
			var loaded = plugin.LoadResults(ProfileId);
			PrintNodes("Loaded profile result", loaded);

			// Core's part: a discovered node per endpoint with its pollers
			var core = new CoreDiscoveryPluginResult();
			foreach (DiscoveredEndpoint endpoint in endpoints)
			{
				// .Value needs a node ID, and the numbering loop above gives one to every
				// endpoint.
				int nodeId = endpoint.GetNodeID().Value;
				core.DiscoveredNodes.Add(new DiscoveredNode { NodeID = nodeId });
				// Every discovered node gets the same three node pollers, keyed by its node ID
				// with net object type N.
				foreach (string pollerType in new[] { "N.Status.ICMP.Native", "N.Cpu.SNMP.HrProcessorLoad", "N.Memory.SNMP.HrStorage" })
					core.DiscoveredPollers.Add(new DiscoveredPoller { NetObjectID = nodeId, NetObjectType = "N", PollerType = pollerType });
			}
			var full = new DiscoveryResultBase();
			full.PluginResults.Add(core);
			// Post-processing receives Core's result and the plug-in's loaded result in one
			// DiscoveryResultBase; the machine type, vendor and icon printed below are read after
			// it.
			full.PluginResults.Add(loaded);
			((IBussinessLayerPostProcessing)plugin).ProcessDiscoveryResult(full);
			// Core's import of the plug-in's nodes: Orion nodes as processed
			var pluginNodes = new HashSet<int>(Nodes(loaded).Select(n => n.NodeId));
			// Only nodes that the plug-in's result also lists are imported, each getting the Orion
			// node ID for its endpoint's address. The others keep a null OrionNodeId and are left
			// out of both listings.
			foreach (DiscoveredNode node in core.DiscoveredNodes.Where(n => pluginNodes.Contains(n.NodeID)))
				node.OrionNodeId = ImportNode(endpoints.First(e => e.GetNodeID() == node.NodeID).IPAddress, pollingMethod, node);
			Console.WriteLine("Processed result:");
			foreach (DiscoveredNode node in core.DiscoveredNodes.Where(n => n.OrionNodeId != null))
				Console.WriteLine("  node {0}: machine type {1}, vendor {2}, icon {3}, pollers [{4}]", node.NodeID, node.MachineType, node.Vendor, node.VendorIcon,
					string.Join(", ", core.DiscoveredPollers.Where(p => p.NetObjectID == node.NodeID).Select(p => p.PollerType)));

			// The plug-in's import gets the full result, whose Core nodes now carry Orion node
			// IDs; the second argument is null.
			plugin.ImportResults(full, null);
			Console.WriteLine("Imported:");
			foreach (DiscoveredNode node in core.DiscoveredNodes.Where(n => n.OrionNodeId != null))
			{
				// Each imported node is read back from the database, so the printed values are
				// what the import left stored.
				var orion = NodeDAL.GetNode(node.OrionNodeId.Value);
				Console.WriteLine("  Orion node {0} ({1}): machine type {2}, vendor {3}, icon {4}, entity type {5}", orion.ID, orion.ObjectSubType, orion.MachineType, orion.Vendor, orion.VendorIcon, orion.EntityType);
			}
			printImport();
			return 0;
		}

		/// <summary>
		/// Any result that is not a VimDiscoveryPluginResult is cast to
		/// HyperVDiscoveryPluginResult; both expose lists of VimDiscoveryPluginNode.
		/// </summary>
		private static IEnumerable<VimDiscoveryPluginNode> Nodes(DiscoveryPluginResultBase result)
		{
			return result is VimDiscoveryPluginResult ? ((VimDiscoveryPluginResult)result).Nodes : ((HyperVDiscoveryPluginResult)result).Nodes;
		}

		private static void PrintNodes(string title, DiscoveryPluginResultBase result)
		{
			Console.WriteLine("{0}: {1} node(s)", title, Nodes(result).Count());
			foreach (VimDiscoveryPluginNode n in Nodes(result))
				Console.WriteLine("  node {0} (ID {1}, profile {2}): {3}, ESX {4}, {5} {6}, URI {7}, credential {8}, parent vCenter {9}, addresses [{10}]",
					n.NodeId, n.Id, n.ProfileId, n.Platform, n.IsVMWareEsx, n.ProductName, n.ProductVersion, n.ServiceUriId, n.CredentialId, n.ParentVCenterIp, string.Join(", ", n.IpAddresses));
		}

		/// <summary>
		/// Core's import: the Orion node of the address, added when there is none.
		/// </summary>
		private static int ImportNode(IPAddress address, string objectSubType, DiscoveredNode node)
		{
			// With no Nodes row for the address, a row is inserted using the address as caption
			// too. Otherwise that row's subtype, machine type, vendor and icon are updated. Both
			// statements end by selecting the node ID that ExecuteScalar returns.
			int? existing = OrionNodeOf(address);
			using (SqlCommand command = SqlHelper.GetTextCommand(existing == null
				? "INSERT INTO Nodes (Caption, IP_Address, ObjectSubType, MachineType, Vendor, VendorIcon) VALUES (@ip, @ip, @subType, @machineType, @vendor, @icon); SELECT last_insert_rowid();"
				: "UPDATE Nodes SET ObjectSubType = @subType, MachineType = @machineType, Vendor = @vendor, VendorIcon = @icon WHERE NodeID = @id; SELECT @id;"))
			{
				command.Parameters.AddWithValue("@ip", address.ToString());
				command.Parameters.AddWithValue("@subType", objectSubType);
				// Null properties become DBNull so they are sent as SQL NULL; @id is bound for the
				// insert too, which does not use it.
				command.Parameters.AddWithValue("@machineType", (object)node.MachineType ?? DBNull.Value);
				command.Parameters.AddWithValue("@vendor", (object)node.Vendor ?? DBNull.Value);
				command.Parameters.AddWithValue("@icon", (object)node.VendorIcon ?? DBNull.Value);
				command.Parameters.AddWithValue("@id", (object)existing ?? DBNull.Value);
				return Convert.ToInt32(SqlHelper.ExecuteScalar(command));
			}
		}

		private static int? OrionNodeOf(IPAddress address)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT NodeID FROM Nodes WHERE IP_Address = @ip"))
			{
				command.Parameters.AddWithValue("@ip", address.ToString());
				object id = SqlHelper.ExecuteScalar(command);
				// No row (null) and a NULL NodeID (DBNull) both mean no node.
				return id == null || id == DBNull.Value ? (int?)null : Convert.ToInt32(id);
			}
		}

		/// <summary>
		/// With no node ID the result is null without any lookup; otherwise the VIM host comes from
		/// the service locator's IHostDAL.
		/// </summary>
		private static VIM.Common.Models.Host ServiceLocatorHost(int? nodeId)
		{
			return nodeId == null ? null : Orion.Core.Common.ServiceLocator.GetService<IHostDAL>().GetHostByNode(nodeId.Value);
		}

		/// <summary>
		/// Runs a query with no parameters and returns the first column of its first row.
		/// </summary>
		private static object Scalar(string sql)
		{
			return SqlHelper.ExecuteScalar(SqlHelper.GetTextCommand(sql));
		}

		/// <summary>
		/// Exit code 2 marks wrong arguments in both commands.
		/// </summary>
		private static int Usage(string text)
		{
			Console.Error.WriteLine("usage: ValteMex.Example.exe " + text);
			return 2;
		}
	}
}
