/*
 * Exercises the VIM discovery plugin around a discovery run. It builds the job description from
 * stored credentials and settings, and turns run endpoints into per-profile results that are
 * stored, loaded and deleted. It also marks VMware nodes and their pollers during processing and
 * import, and migrates old profile settings. The tests read and write the test database through
 * the Sql helper, and each takes a fresh profile id from NewId so they do not see each other's
 * rows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.Models.OldDiscoveryModels;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Core.SharedCredentials.Credentials;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Interfaces;
using ValteMex.VIM.Common.Configuration;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;
using static ValteMex.Tests.VMware.VMwareTestSupport;

namespace ValteMex.Tests.Discovery
{
	[Collection(DiscoveryTestSupport.AloneCollection)]
	public class VimDiscoveryPluginTests
	{
		/// <summary>
		/// Builds an endpoint that looks already detected: a node id, a logged-in vSphere service
		/// with credential 4 and URI id 1, and a device feature whose only address is the
		/// endpoint's own.
		/// </summary>
		private static DiscoveredEndpoint VimEndpoint(string address, int nodeId, bool? isEsx, string product)
		{
			var endpoint = Endpoint(address);
			endpoint.SetNodeID(nodeId);
			endpoint.Protocols.Add(new VMwareVSphereService { SuccessfullyConnected = true, SuccessfullyLogged = true, CredentialId = 4, UriId = 1, Uri = "https://{0}/sdk" });
			endpoint.Features.Add(new VMwareVSphereDevice { IsESX = isEsx, ProductName = product, ProductVersion = "5.5.0", IpAddresses = new List<string> { address } });
			return endpoint;
		}

		[Fact]
		public void The_job_description_takes_the_stored_credentials_uris_and_timeout()
		{
			EnsureDatabase();
			var credential = new UsernamePasswordCredential { Name = "esx", Username = "root", Password = "esx-secret" };
			// The credential is stored under the VIM group first, so it has an ID the plugin
			// configuration can select.
			new CredentialManager().AddCredential("VIM", credential);
			// INSERT OR REPLACE keeps one settings row even if it was written before; the
			// description must read 4500 back as its probe timeout.
			Sql("INSERT OR REPLACE INTO Settings (SettingID, CurrentValue) VALUES ('SWNetPerfMon-Settings-ESX API Timeout', '4500')");
			var configuration = new DiscoveryConfigurationBase();
			// int.MaxValue is an id with no stored credential; the Single call below shows it is
			// dropped.
			configuration.PluginConfigurations.Add(new VimDiscoveryPluginConfiguration { IsDiscoveryForVimEnabled = true, SelectedVmWareCredentials = { credential.ID.Value, int.MaxValue } });

			var description = (VimDiscoveryPluginJobDescription)new VimDiscoveryPlugin().GetJobDescription(configuration);

			Assert.True(description.IsDiscoveryForVimEnabled);
			Assert.Equal(4500, description.ProbeTimeout);
			var found = description.SelectedVmWareCredentials.Single();
			// The id comes back as a long, hence the cast in the expected values.
			Assert.Equal(new object[] { (long)credential.ID.Value, "root", "esx-secret" }, new object[] { found.Id, found.Login, found.Password });
			Assert.Contains(description.WebServiceURIs, uri => uri.Uri == "https://{0}/sdk");
			// A configuration without a VIM plugin configuration is refused with
			// InvalidOperationException.
			Assert.Throws<InvalidOperationException>(() => new VimDiscoveryPlugin().GetJobDescription(new DiscoveryConfigurationBase()));
		}

		[Fact]
		public void Results_go_from_the_run_to_the_profile_store_and_back()
		{
			var plugin = new VimDiscoveryPlugin();
			int profile = NewId();
			var notVim = Endpoint("127.0.5.3");
			notVim.SetNodeID(3);
			// Only the endpoint carrying the vSphere service and device becomes a node; notVim,
			// with node id 3, is left out.
			var run = new DiscoveryRun(new[] { VimEndpoint("127.0.5.1", 1, true, "VMware ESXi"), notVim });

			var result = (VimDiscoveryPluginResult)plugin.GetProfileResultFromDiscoveryRun(run, new DiscoveryJobContext { ProfileId = profile });
			var node = result.Nodes.Single();
			// The credential id 4 moves from the service to the node as a long?, and the ESX flag
			// and product name come from the device.
			Assert.Equal(new object[] { 1, profile, VirtualizationPlatform.VMware, (long?)4, true, "VMware ESXi" },
				new object[] { node.NodeId, node.ProfileId, node.Platform, node.CredentialId, node.IsVMWareEsx, node.ProductName });

			var discovery = new DiscoveryResultBase();
			discovery.PluginResults.Add(result);
			plugin.StoreDiscoveryResult(discovery);
			// Storing the same result twice must still load back as one node.
			plugin.StoreDiscoveryResult(discovery);
			var loaded = ((VimDiscoveryPluginResult)plugin.LoadResults(profile)).Nodes.Single();
			Assert.Equal(new object[] { 1, true, "127.0.5.1" }, new object[] { loaded.NodeId, loaded.IsVMWareEsx, loaded.IpAddresses.Single() });

			var old = new DiscoveryResult { ProfileID = profile };
			Assert.Empty(((VimDiscoveryPluginResult)plugin.CreatePluginResultFromOldDiscoveryResult(old)).Nodes);
			// An old result with no nodes gives no VIM nodes; once node 1, which the store holds
			// for this profile, is added, one node comes back.
			old.DiscoveryNodes.Add(new DiscoveryNode { NodeID = 1 });
			Assert.Single(((VimDiscoveryPluginResult)plugin.CreatePluginResultFromOldDiscoveryResult(old)).Nodes);

			((IResultManagement)plugin).DeleteResultsForProfile(profile);
			// After the delete the profile loads as an empty result.
			Assert.Empty(((VimDiscoveryPluginResult)plugin.LoadResults(profile)).Nodes);
			// A discovery result that carries no VIM plugin result cannot be stored.
			Assert.Throws<InvalidOperationException>(() => plugin.StoreDiscoveryResult(new DiscoveryResultBase()));
		}

		[Fact]
		public void Processing_and_import_mark_the_vmware_nodes_and_publish_the_import()
		{
			var plugin = new VimDiscoveryPlugin();
			int profile = NewId();
			var vim = (VimDiscoveryPluginResult)plugin.GetProfileResultFromDiscoveryRun(
				new DiscoveryRun(new[] { VimEndpoint("127.0.5.1", 1, true, "VMware ESXi"), VimEndpoint("127.0.5.2", 2, false, "VMware vCenter Server") }),
				new DiscoveryJobContext { ProfileId = profile });
			var core = new CoreDiscoveryPluginResult();
			// Nodes 1 and 2 match the ESX and vCenter results; node 3 has no VIM result and must
			// stay untouched.
			for (int id = 1; id <= 3; id++)
				core.DiscoveredNodes.Add(new DiscoveredNode { NodeID = id, OrionNodeId = OrionNode("SNMP") });
			// Both VMware nodes get the same three pollers, so any difference after processing
			// comes from the node kind alone.
			foreach (string type in new[] { "N.Cpu.SNMP.HrProcessorLoad", "N.Status.ICMP.Native", "N.Memory.SNMP.HrStorage" })
			{
				core.DiscoveredPollers.Add(new DiscoveredPoller { NetObjectID = 1, NetObjectType = "N", PollerType = type });
				core.DiscoveredPollers.Add(new DiscoveredPoller { NetObjectID = 2, NetObjectType = "N", PollerType = type });
			}
			var discovery = new DiscoveryResultBase();
			discovery.PluginResults.Add(core);
			discovery.PluginResults.Add(vim);

			plugin.ProcessDiscoveryResult(discovery);
			Assert.Equal(new[] { "VMware ESX Server", "VMware vCenter Server", null }, core.DiscoveredNodes.Select(n => n.MachineType));
			Assert.Equal("6876.gif", core.DiscoveredNodes[0].VendorIcon);
			// The ESX host keeps only its ICMP status poller, while the vCenter node keeps all
			// three.
			Assert.Equal(new[] { "N.Status.ICMP.Native" }, core.DiscoveredPollers.Where(p => p.NetObjectID == 1).Select(p => p.PollerType));
			Assert.Equal(3, core.DiscoveredPollers.Count(p => p.NetObjectID == 2));

			plugin.ImportResults(discovery, null);
			var imported = core.DiscoveredNodes.Select(n => VIM.Data.NodeDAL.GetNode(n.OrionNodeId.Value)).ToList();
			Assert.Equal(new[] { "VMware Inc.", "VMware Inc.", null }, imported.Select(n => n.Vendor));
			Assert.Equal(new[] { "Orion.VIM.Hosts", "Orion.VIM.VCenters", null }, imported.Select(n => n.EntityType));
			// The properties list the profile and each discovery node id paired with its imported
			// node id, for example ProfileID=7;Nodes=1:40,2:41; exactly one indication row must
			// match.
			string expected = "ProfileID=" + profile + ";Nodes=1:" + imported[0].ID + ",2:" + imported[1].ID;
			Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Indications WHERE IndicationType = 'DISCOVERY_IMPORT_VIM_INDICATION' AND Properties = @p0", expected));
		}

		[Fact]
		public void Old_profile_settings_migrate_and_a_one_time_job_drops_the_esx_cpu_and_memory_pollers()
		{
			var plugin = new VimDiscoveryPlugin();
			int profile = NewId();
			// The old profile row enables VIM discovery and lists credentials 6 then 5; the
			// migrated configuration must list them as 5, 6.
			Sql("INSERT INTO VIM_OldDiscoveryProfiles VALUES (@p0, 1); INSERT INTO VIM_OldDiscoveryProfileCredentials VALUES (@p0, 6), (@p0, 5)", profile);

			string text = ((IDiscoveryMigration)plugin).GetDiscoveryConfiguration(profile);
			// The migration returns XML text, so it is read back with a DataContractSerializer
			// that knows the plugin's types.
			var serializer = new DataContractSerializer(typeof(DiscoveryPluginConfigurationBase), plugin.GetKnownTypes());
			var configuration = (VimDiscoveryPluginConfiguration)serializer.ReadObject(XmlReader.Create(new StringReader(text)));
			Assert.True(configuration.IsDiscoveryForVimEnabled);
			Assert.Equal(new long[] { 5, 6 }, configuration.SelectedVmWareCredentials);
			// A profile id with no old row migrates as disabled.
			Assert.False(((VimDiscoveryPluginConfiguration)serializer.ReadObject(XmlReader.Create(new StringReader(((IDiscoveryMigration)plugin).GetDiscoveryConfiguration(NewId()))))).IsDiscoveryForVimEnabled);

			// A one-time job built from an empty credential list selects no VMware credentials.
			Assert.Empty(((VimDiscoveryPluginConfiguration)plugin.GetOneTimeJobConfiguration(1, null, new List<Orion.Core.SharedCredentials.Credential>())).SelectedVmWareCredentials);
			int node = OrionNode("SNMP");
			// The node becomes an ESX host through its entity type and gets a CPU and an ICMP
			// poller; updating its managed status returns nothing but must delete the CPU poller.
			Sql("UPDATE Nodes SET EntityType = 'Orion.VIM.Hosts' WHERE NodeID = @p0; INSERT INTO Pollers (NetObjectType, NetObjectID, PollerType) VALUES ('N', @p0, 'N.Cpu.SNMP.HrProcessorLoad'), ('N', @p0, 'N.Status.ICMP.Native')", node);
			Assert.Empty(plugin.UpdateDiscoveredResourcesManagedStatus(new DiscoveredObjectTree(new object[0]), node));
			// group_concat joins every remaining poller type, so a single name proves only the
			// ICMP poller is left.
			Assert.Equal("N.Status.ICMP.Native", Sql("SELECT group_concat(PollerType) FROM Pollers WHERE NetObjectID = @p0", node));
		}
	}
}
