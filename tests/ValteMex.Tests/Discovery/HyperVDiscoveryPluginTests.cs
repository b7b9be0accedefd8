/*
 * Drives HyperVDiscoveryPlugin against the test run's Orion database. One test turns a discovery
 * run into stored Hyper-V node results, marks machine types and imports WMI nodes as hosts; the
 * other makes a node a host and back through a one-time job's selection. HostCount reads VIM_Hosts
 * directly, so each step's effect on the database can be checked.
 */
using System;
using System.Linq;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Data;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;
using static ValteMex.Tests.VMware.VMwareTestSupport;

namespace ValteMex.Tests.Discovery
{
	[Collection(DiscoveryTestSupport.AloneCollection)]
	public class HyperVDiscoveryPluginTests
	{
		private const string MachineType = "Microsoft Hyper-V Server";

		private static int HostCount(int node)
		{
			return Convert.ToInt32(Sql("SELECT COUNT(*) FROM VIM_Hosts WHERE NodeID = @p0 AND Platform = 1 AND PollingMethod = @p1", node, (int)HostPollingMethod.HyperVProvider));
		}

		[Fact]
		public void Hyper_v_results_are_stored_processed_and_imported_as_hosts()
		{
			var plugin = new HyperVDiscoveryPlugin();
			int profile = NewId();
			var hyperV = Endpoint("127.0.6.1");
			hyperV.SetNodeID(1);
			hyperV.Features.Add(new DiscoveredHyperVFeature());
			var snmp = Endpoint("127.0.6.2");
			snmp.SetNodeID(2);
			snmp.Features.Add(new DiscoveredHyperVFeature());
			var other = Endpoint("127.0.6.3");
			other.SetNodeID(3);
			// Only endpoints with a DiscoveredHyperVFeature become result nodes, so 1 and 2 appear
			// and 3 does not.
			var result = (HyperVDiscoveryPluginResult)plugin.GetProfileResultFromDiscoveryRun(new DiscoveryRun(new[] { hyperV, snmp, other }), new DiscoveryJobContext { ProfileId = profile });
			Assert.Equal(new[] { 1, 2 }, result.Nodes.Select(n => n.NodeId));
			Assert.All(result.Nodes, n => Assert.Equal(VirtualizationPlatform.HyperV, n.Platform));

			// a VMware row of the same profile is left alone
			new VIM.Data.Db.VimDiscoveryDAL().SaveVimDiscoveryPluginNodes(new[] { new VimDiscoveryPluginNode { NodeId = 9, ProfileId = profile, Platform = VirtualizationPlatform.VMware } }.ToList());
			var discovery = new DiscoveryResultBase();
			discovery.PluginResults.Add(result);
			// Storing and loading keep the Hyper-V nodes and leave the VMware row of the same
			// profile in place.
			plugin.StoreDiscoveryResult(discovery);
			Assert.Equal(new[] { 1, 2 }, ((HyperVDiscoveryPluginResult)plugin.LoadResults(profile)).Nodes.Select(n => n.NodeId));
			Assert.Single(new VIM.Data.Db.VimDiscoveryDAL().GetVimDiscoveryPluginNodes(profile, VirtualizationPlatform.VMware));

			var core = new CoreDiscoveryPluginResult();
			core.DiscoveredNodes.Add(new DiscoveredNode { NodeID = 1, OrionNodeId = OrionNode("WMI") });
			core.DiscoveredNodes.Add(new DiscoveredNode { NodeID = 2, OrionNodeId = OrionNode("SNMP") });
			core.DiscoveredNodes.Add(new DiscoveredNode { NodeID = 3, OrionNodeId = OrionNode("WMI") });
			discovery.PluginResults.Add(core);
			// MachineType is set for each node whose endpoint had the feature, the SNMP one
			// included, and stays null for node 3.
			plugin.ProcessDiscoveryResult(discovery);
			Assert.Equal(new[] { MachineType, MachineType, null }, core.DiscoveredNodes.Select(n => n.MachineType));

			// The row may not exist yet, which the later assertion counts as 0.
			object before = Sql("SELECT NewNodesCount FROM VIM_Notifications WHERE Platform = 1");
			// Import makes only the WMI node a host, with the host EntityType and one host row;
			// the SNMP node gets neither, and the notification count grows by one.
			plugin.ImportResults(discovery, null);
			int wmiNode = core.DiscoveredNodes[0].OrionNodeId.Value, snmpNode = core.DiscoveredNodes[1].OrionNodeId.Value;
			Assert.Equal(MachineType, NodeDAL.GetNode(wmiNode).MachineType);
			Assert.Equal("Orion.VIM.Hosts", NodeDAL.GetNode(wmiNode).EntityType);
			Assert.Equal(1, HostCount(wmiNode));
			Assert.Null(NodeDAL.GetNode(snmpNode).EntityType);
			Assert.Equal(0, HostCount(snmpNode));
			Assert.Equal((before == null ? 0 : Convert.ToInt64(before)) + 1, Convert.ToInt64(Sql("SELECT NewNodesCount FROM VIM_Notifications WHERE Platform = 1")));

			// importing again creates no second host
			plugin.ImportResults(discovery, null);
			Assert.Equal(1, HostCount(wmiNode));
		}

		[Fact]
		public void A_one_time_job_turns_a_selected_node_into_a_host_and_a_deselected_one_back()
		{
			var plugin = new HyperVDiscoveryPlugin();
			int node = OrionNode("WMI");
			var selection = new DiscoveredHyperV { DiscoveredNodeID = 1 };
			var discoveredNode = new DiscoveredNode { NodeID = 1 };
			var tree = new DiscoveredObjectTree(new object[] { discoveredNode, selection });

			// With no host yet, the selection reads as not selected.
			plugin.GetDiscoveredResourcesManagedStatus(tree, node);
			Assert.False(selection.IsSelected);
			selection.IsSelected = true;
			// Applying the selection returns an empty collection, sets MachineType and creates one
			// host row; reading again then marks the selection selected.
			Assert.Empty(plugin.UpdateDiscoveredResourcesManagedStatus(tree, node));
			Assert.Equal(MachineType, discoveredNode.MachineType);
			Assert.Equal("Orion.VIM.Hosts", NodeDAL.GetNode(node).EntityType);
			Assert.Equal(1, HostCount(node));
			selection.IsSelected = false;
			plugin.GetDiscoveredResourcesManagedStatus(tree, node);
			Assert.True(selection.IsSelected);

			selection.IsSelected = false;
			// Deselecting and applying removes the host row again; the configuration below comes
			// back even with null arguments.
			plugin.UpdateDiscoveredResourcesManagedStatus(tree, node);
			Assert.Equal(0, HostCount(node));
			Assert.IsType<VIM.Common.Configuration.HyperVDiscoveryPluginConfiguration>(plugin.GetOneTimeJobConfiguration(node, null, null));
		}
	}
}
