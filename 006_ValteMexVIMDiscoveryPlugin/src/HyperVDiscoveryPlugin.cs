/*
 * Connects Hyper-V detection to a larger discovery framework: it hands out the detection activity,
 * inventory step and job description, then turns discovery results into per-profile Hyper-V node
 * records and finally into Hyper-V hosts. Scheduled runs go through
 * GetProfileResultFromDiscoveryRun, which picks endpoints carrying a Hyper-V feature, and
 * StoreDiscoveryResult and LoadResults persist and reload that node list per profile. At import,
 * ProcessDiscoveryResult and ImportResults match those records to core-discovered nodes by NodeID,
 * stamp the Hyper-V machine type and VIM host entity type, and ProcessHyperVResults creates any
 * missing Host rows. The one-time-job methods do the same for a single node chosen in a selection
 * tree, or delete its host when it is deselected. All data access goes through the shared
 * ServiceLocator, which the constructor prepares.
 */
using ValteMex.Orion.Core.Common;
using ValteMex.Orion.Core.Models;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Interfaces;
using ValteMex.Orion.Core.Models.OldDiscoveryModels;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.DiscoveryPlugin;
using ValteMex.Orion.Discovery.Contract.Inventory;
using ValteMex.Orion.Discovery.Contract.PostProcessing;
using ValteMex.VIM.Common;
using ValteMex.VIM.Common.Configuration;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Common.Notification;
using ValteMex.VIM.Data;
using ValteMex.VIM.Data.Db;
using ValteMex.VIM.Data.Linq;
using ValteMex.VIM.Data.Notifications;
using ValteMex.VIM.DiscoveryPlugin.Activities;
using ValteMex.VIM.DiscoveryPlugin.Model;
using ValteMex.VIM.DiscoveryPlugin.Notifications;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net;

namespace ValteMex.VIM.DiscoveryPlugin
{
    /// <summary>
    /// Implementation of Discovery Plugin interface for Hyper-V discovery of VIM.
    /// </summary>    
    [SuppressMessage("Microsoft.Design", "CA1001:TypesThatOwnDisposableFieldsShouldBeDisposable")]
    public class HyperVDiscoveryPlugin : IDiscoveryPlugin, IBussinessLayerPostProcessing, IOneTimeJobSupport, IScheduledResultConvertor
    {
        #region interface methods

        public DiscoveryPluginJobDescriptionBase GetJobDescription(DiscoveryConfigurationBase discoveryConfiguration)
        {
            // A fresh description object is returned on every call; the configuration argument is
            // not read.
            return new HyperVDiscoveryPluginJobDescription();
        }

        public IList<Activity> GetDetectionDefinitions()
        {
            return new List<Activity>() { new HyperVDetection() };
        }

        public IList<InventoryStep> GetInventoryDefinitions()
        {
            return new List<InventoryStep>() { new HyperVInventory() };
        }

        public IList<PostProcessingTask> GetPostProcessingTaskDefinition()
        {
            return new List<PostProcessingTask>();
        }

        /// <summary>
        /// Rebuilds a result for the profile purely from what StoreDiscoveryResult saved, filtered
        /// to the Hyper-V platform.
        /// </summary>
        public DiscoveryPluginResultBase LoadResults(int profileID)
        {
            log.DebugFormat("Loading results from profile {0}", profileID);

            var results = new HyperVDiscoveryPluginResult
            {
                ProfileId = profileID
            };

            // load from database
            var dal = ServiceLocator.GetService<IVimDiscoveryDAL>();

            var nodes = dal.GetVimDiscoveryPluginNodes(profileID, VirtualizationPlatform.HyperV);

            results.Nodes = nodes.ToList();

            return results;
        }

        /// <summary>
        /// Both the core result and the Hyper-V result must be present; if either is missing the
        /// import logs an error and does nothing, without throwing.
        /// </summary>
        public void ImportResults(DiscoveryResultBase discoveryResult, Action<string, double> logAction)
        {
            var coreResult = discoveryResult.GetPluginResultOfType<CoreDiscoveryPluginResult>();
            if (coreResult == null)
            {
                log.ErrorFormat("Hyper-V Discovery - result from Core not found.");
                return;
            }

            var hyperVResult = discoveryResult.GetPluginResultOfType<HyperVDiscoveryPluginResult>();
            if (hyperVResult == null)
            {
                log.ErrorFormat("Hyper-V Discovery - result from Hyper-V not found.");
                return;
            }

            // nothing found
            if (hyperVResult.Nodes.Count == 0)
            {
                return;
            }

            var nodeDal = ServiceLocator.GetService<INodeDAL>();

            var hyperVOrionNodesId = new List<int>();

            // foreach hyper-v node - mark as "hyper-v" in node table
            foreach (var hyperVDiscoveryNode in hyperVResult.Nodes)
            {
                // NodeId here is the discovery-time node identifier, not the Orion node ID; the
                // matching core node supplies the Orion ID.
                var discoveredNodeID = hyperVDiscoveryNode.NodeId;
                // Example: a Hyper-V record with NodeId 5 matches the core node whose NodeID is 5;
                // if that core node has OrionNodeId 42, node 42 is loaded, and if it is a WMI node
                // its type is stamped and 42 is queued for host creation.
                var discoveredNode = coreResult.DiscoveredNodes.FirstOrDefault(item => item.NodeID == discoveredNodeID);
                if (discoveredNode == null)
                {
                    log.WarnFormat("Hyper-V Discovery - Orion node {0} not found", discoveredNodeID);
                    continue;
                }

                // OrionNodeId can be null only if node was not discovered nor assigned by Customer User when Discovery profile being compiled 
                if (!discoveredNode.OrionNodeId.HasValue)
                {
                    log.WarnFormat("Hyper-V Discovery - provided Orion node {0} has no ID.", discoveredNodeID);
                    continue;
                }

                var node = nodeDal.GetNode(discoveredNode.OrionNodeId.Value);
                if (node == null)
                {
                    log.WarnFormat("Hyper-V Discovery - Orion node with NodeID={0} not found in database.", discoveredNode.OrionNodeId.Value);
                    continue;
                }

                // Only nodes whose ObjectSubType is WMI, compared case-insensitively, become
                // Hyper-V hosts; others are skipped but the loop goes on.
                if (!node.ObjectSubType.Equals("WMI", StringComparison.OrdinalIgnoreCase))
                {
                    log.InfoFormat("Hyper-V Discovery - skipping node (NodeID={0}) which is not WMI.", discoveredNode.OrionNodeId.Value);
                    continue;
                }

                // The node row is written only when the machine type differs, so repeated imports
                // do not rewrite unchanged nodes.
                if (string.Compare(node.MachineType, Strings.HyperVMachineType, StringComparison.OrdinalIgnoreCase) != 0)
                {
                    node.MachineType = Strings.HyperVMachineType;
                    nodeDal.UpdateNode(node);
                }

                // The entity type is set on every accepted node, whether or not its machine type
                // had to change.
                nodeDal.UpdateEntityType(discoveredNode.OrionNodeId.Value, "Orion.VIM.Hosts");

                // we should use OrionNodeId from where it has been discovered (node.NodeID is the same identifier)
                hyperVOrionNodesId.Add(discoveredNode.OrionNodeId.Value);
            }

            // process information from discovery, e.g. update Node standard entity, create new vim tables, ...
            if (hyperVOrionNodesId.Count > 0)
            {
                // Runs only when at least one node passed every check, and the notification count
                // equals the number of accepted nodes, duplicates included.
                ProcessHyperVResults(hyperVOrionNodesId);

                var notificationManager = ServiceLocator.GetService<INotificationsManager>();
                notificationManager.UpdateNewNodesFoundNotification(hyperVOrionNodesId.Count, VirtualizationPlatform.HyperV);
            }
        }

        public DiscoveryPluginResultBase GetProfileResultFromDiscoveryRun(DiscoveryRun discoveryRun, DiscoveryJobContext jobContext)
        {
            // This implementation is used when using 
            // scheduled discovery. This method must be implemented if you expect the
            // plugin to be used from the new scheduled discovery. 
            // You should mainly parse the activity results and populate
            // the profile result with them, so they can be presisted. Results which
            // are not parsed here will not be persisted using the scheduled discovery.
            var result = new HyperVDiscoveryPluginResult
            {
                ProfileId = jobContext.ProfileId,
                Nodes = new List<VimDiscoveryPluginNode>()
            };

            // Only endpoints carrying a DiscoveredHyperVFeature are kept; an endpoint without a
            // node ID or a job without a profile ID is recorded with -1 in that field, and Id
            // stays null for the store to assign.
            result.Nodes.AddRange(discoveryRun.Endpoints
                .Where(endpoint => endpoint.GetFirstFeatureOfType<DiscoveredHyperVFeature>() != null)
                .Select(input => new VimDiscoveryPluginNode
                {
                    Id = null,
                    NodeId = input.GetNodeID() ?? -1,
                    ProfileId = jobContext.ProfileId ?? -1,
                    Platform = VirtualizationPlatform.HyperV
                })
            );

            // Nodes is a List, so Count() yields its element count directly.
            log.DebugFormat("Number of Hyper-V nodes: {0}", result.Nodes.Count());

            return result;
        }

        /// <summary>
        /// Throws when the Hyper-V part is missing, but quietly stores nothing when the result has
        /// no profile ID.
        /// </summary>
        public void StoreDiscoveryResult(DiscoveryResultBase result)
        {
            var pluginResult = result.GetPluginResultOfType<HyperVDiscoveryPluginResult>();
            if (pluginResult == null)
            {
                throw new System.InvalidOperationException("VIM part of result is missing");
            }

            if (pluginResult.ProfileId == null)
            {
                return;
            }

            int profileId = pluginResult.ProfileId.Value;
            log.DebugFormat("Storing results to profile {0} - number of results {1}.", profileId, pluginResult.Nodes.Count);

            var dal = ServiceLocator.GetService<IVimDiscoveryDAL>();
            // The old rows for this profile and platform are deleted before saving, so the stored
            // set is replaced by the new result rather than merged with it.
            dal.DeleteVimDiscoveryPluginNodes(profileId, VirtualizationPlatform.HyperV);
            dal.SaveVimDiscoveryPluginNodes(pluginResult.Nodes);
        }

        /// <summary>
        /// Lists the plugin-specific types the framework must know to handle configuration, job
        /// description, result and tree-object instances.
        /// </summary>
        public List<Type> GetKnownTypes()
        {
            return new List<Type>()
                {
                    typeof (HyperVDiscoveryPluginConfiguration),
                    typeof (HyperVDiscoveryPluginJobDescription),
                    typeof (HyperVDiscoveryPluginResult),
                    typeof (DiscoveredHyperV)
                };
        }

        public string GetImportPhaseName()
        {
            return @"Node import";
        }

        /// <summary>
        /// Returns the Hyper-V part of the result as it stands, or null when that part is absent.
        /// </summary>
        public DiscoveryPluginResultBase FilterOutItemsFromIgnoreList(DiscoveryResultBase pluginResultBase)
        {
            return pluginResultBase.GetPluginResultOfType<HyperVDiscoveryPluginResult>();
        }

        public void ProcessDiscoveryResult(DiscoveryResultBase result)
        {
            // This method is called for all plugins, even ones which cannot discover anything. We 
            // have to be carefull not to use plugin's result if it is null. This happens only if we 
            // are not doing full discovery (only update of what was discovered before). In case of 
            // full discovery the results are always there.
            if (result == null) 
                throw new ArgumentNullException();

            // Unlike ImportResults, a missing core part here throws instead of being logged.
            var coreResult = result.GetPluginResultOfType<CoreDiscoveryPluginResult>();
            if (coreResult == null)
            {
                throw new NullReferenceException("core part of result is missing");
            }

            var hyperVResult = result.GetPluginResultOfType<HyperVDiscoveryPluginResult>();
            if (hyperVResult == null)
            {
                return;
            }

            // Matching is a linear search per core node, so cost grows with the product of the two
            // node counts.
            foreach (var node in coreResult.DiscoveredNodes)
            {
                var discoveredNode = hyperVResult.Nodes.FirstOrDefault(item => item.NodeId == node.NodeID);

                // further modify discovered node provided by Core
                if (discoveredNode != null)
                {
                    // Changes only the in-memory core node; persisting the machine type to the
                    // database happens later in ImportResults.
                    node.MachineType = Strings.HyperVMachineType;
                }
            }
        }

        #endregion

        #region private fields

        /// <summary>
        /// One logger per plugin instance, shared by all its methods.
        /// </summary>
        private Logging.Log log = new Logging.Log();

        #endregion

        #region constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="HyperVDiscoveryPlugin"/> class.
        /// </summary>
        public HyperVDiscoveryPlugin()
        {
            // The service locator must be ready before any method calls ServiceLocator.GetService,
            // so it is set up here when the plugin is built.
            InitializeServiceLocator();
        }

        #endregion

        public DiscoveryPluginConfigurationBase GetOneTimeJobConfiguration(int? nodeId, IPAddress ip, List<Orion.Core.SharedCredentials.Credential> credentials)
        {
            // The node, address and credentials are not used; a default configuration is always
            // returned.
            return new HyperVDiscoveryPluginConfiguration();
        }

        public void GetDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId)
        {
            // Only the first DiscoveredHyperV object in the tree is considered.
            var hyperVDiscoveredObject = treeOfSelection.GetAllTreeObjectsOfType<DiscoveredHyperV>().FirstOrDefault();
            if (hyperVDiscoveredObject != null)
            {
                IHostDAL hostDal = ServiceLocator.GetService<IHostDAL>();
                Host host = hostDal.GetHostByNode(nodeId);

                // The tree entry is pre-selected exactly when a Hyper-V host already exists for
                // the node, so the user sees its current managed state.
                hyperVDiscoveredObject.IsSelected = (host != null);
            }
        }

        /// <summary>
        /// Applies the user's choice from the selection tree: selected turns the node into a
        /// Hyper-V host, deselected removes any existing host. The returned dictionary is always
        /// empty.
        /// </summary>
        public Dictionary<string, int> UpdateDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId)
        {
            var supplementaryData = new Dictionary<string, int>();

            DiscoveredHyperV hyperVDiscoveredObject = treeOfSelection.GetAllTreeObjectsOfType<DiscoveredHyperV>()
                .FirstOrDefault();
            if (hyperVDiscoveredObject == null) return supplementaryData;

            if (hyperVDiscoveredObject.IsSelected)
            {
                // The tree's discovered node is matched by the discovery NodeID stored on the
                // Hyper-V object, not by the Orion nodeId parameter.
                DiscoveredNode discoveredNode = treeOfSelection.GetAllTreeObjectsOfType<DiscoveredNode>()
                    .FirstOrDefault(item => item.NodeID == hyperVDiscoveredObject.DiscoveredNodeID);
                if (discoveredNode != null)
                {
                    discoveredNode.MachineType = Strings.HyperVMachineType;
                }
                else
                {
                    // A missing tree node is only logged; the database update below still runs for
                    // nodeId.
                    log.Warn("Hyper-V One time job - no corresponding Orion node found.");
                }

                // Load node and update its ManagedMachineType
                var nodeDal = ServiceLocator.GetService<INodeDAL>();
                var nodeFromDb = nodeDal.GetNode(nodeId);
                nodeFromDb.MachineType = Strings.HyperVMachineType;
                // EntityType is set on the object before the update and then written again by
                // UpdateEntityType, so both write paths carry the new value.
                nodeFromDb.EntityType = "Orion.VIM.Hosts";
                nodeDal.UpdateNode(nodeFromDb);

                nodeDal.UpdateEntityType(nodeId, "Orion.VIM.Hosts");

                // Ensures a Host row exists for this node; an existing host is left unchanged.
                this.ProcessHyperVResults(new[] { nodeId });
            }
            else
            {
                var hostDal = ServiceLocator.GetService<IHostDAL>();
                Host host = hostDal.GetHostByNode(nodeId);
                if (host != null)
                    hostDal.DeleteHost(host.ID, VirtualizationPlatform.HyperV);
            }

            return supplementaryData;
        }

        public IEnumerable<IDiscoveredObjectGroup> GetDiscoveredObjectGroups()
        {
            // Empty arrays mean the plugin contributes no object groups or selection types to the
            // selection UI.
            return new IDiscoveredObjectGroup[] { };
        }

        public IEnumerable<ISelectionType> GetSelectionTypes()
        {
            return new ISelectionType[] { };
        }

        public DiscoveryPluginResultBase CreatePluginResultFromOldDiscoveryResult(DiscoveryResult oldResult)
        {
            var dal = ServiceLocator.GetService<IVimDiscoveryDAL>();
            var nodes = dal.GetVimDiscoveryPluginNodes(oldResult.ProfileID, VirtualizationPlatform.HyperV);
            // Keeps only stored Hyper-V records whose NodeId also appears among the old result's
            // discovery nodes; for example, stored records for nodes 3 and 7 against an old result
            // holding node 7 yield one record.
            var matchedNodes = nodes.Where(n => oldResult.DiscoveryNodes.Any(dn => dn.NodeID == n.NodeId));

            var result = new HyperVDiscoveryPluginResult();
            result.Nodes.AddRange(matchedNodes);

            return result;
        }

        #region private helper methods

        private void InitializeServiceLocator()
        {
            // The first locked block handles the case where another plugin or earlier instance
            // already initialized the locator.
            lock (ServiceLocator.SyncRoot)
            {
                // Each of the five services is replaced with a new instance; passing true to
                // CreateInstance allows non-public constructors. The early return skips building a
                // container.
                if (ServiceLocator.IsInitialized)
                {
                    // Overwrite previous single-instance business layer objects like caches
                    // This is necessary when executing class outside application domain, e.g. by discovery
                    // Overwriting in ServiceLocator.AddOrReplaceService is thread-safe.
                    ServiceLocator.AddOrReplaceService<IVimDiscoveryDAL>(System.Activator.CreateInstance(typeof(ValteMex.VIM.Data.Db.VimDiscoveryDAL), true) as IVimDiscoveryDAL);
                    ServiceLocator.AddOrReplaceService<IHostDAL>(System.Activator.CreateInstance(typeof(ValteMex.VIM.Data.Linq.HostDAL), true) as IHostDAL);
                    ServiceLocator.AddOrReplaceService<INodeDAL>(System.Activator.CreateInstance(typeof(ValteMex.VIM.Data.NodeDAL), true) as INodeDAL);
                    ServiceLocator.AddOrReplaceService<INotificationsManager>(System.Activator.CreateInstance(typeof(ValteMex.VIM.Data.Notifications.NotificationsManager), true) as INotificationsManager);
                    ServiceLocator.AddOrReplaceService<IIndicationPublisher>(System.Activator.CreateInstance(typeof(ValteMex.VIM.DiscoveryPlugin.Notifications.VimIndicationPublisher), true) as IIndicationPublisher);
                    return;
                }
            }

            // prepare types
            var types = new[]
            {
                VimDiscoveryPlugin.GetTypes<IVimDiscoveryDAL, VimDiscoveryDAL>(),
                VimDiscoveryPlugin.GetTypes<IHostDAL, HostDAL>(),
                VimDiscoveryPlugin.GetTypes<INodeDAL, NodeDAL>(),
                VimDiscoveryPlugin.GetTypes<INotificationsManager, NotificationsManager>(),
                VimDiscoveryPlugin.GetTypes<IIndicationPublisher, VimIndicationPublisher>()
            };

            // The container is built outside the lock, so concurrent constructors may each build
            // one; only the first to take the second lock installs it, and the others are
            // discarded.
            var container = new ServiceContainer();
            container.Initialize();
            container.Load(types);

            // Initialize only in case no other plugin created container before.
            // This condition is thread-safe.
            lock (ServiceLocator.SyncRoot)
            {
                // Rechecking under the lock keeps a container installed by another thread
                // meanwhile from being replaced.
                if (!ServiceLocator.IsInitialized)
                {
                    // The second argument to Initialize is passed as false.
                    ServiceLocator.Initialize(container, false);
                }
            }
        }

        #endregion

        /// <summary>
        /// Creates a Host only for nodes that have none, marked Discovered with Unknown managed
        /// status and polled by the Hyper-V provider; nodes that already have a host are skipped,
        /// so calling this again for the same IDs adds nothing.
        /// </summary>
        internal void ProcessHyperVResults(IEnumerable<int> hyperVOrionNodeIDs)
        {
            var hostDal = ServiceLocator.GetService<IHostDAL>();

            foreach (int hyperVOrionNodeId in hyperVOrionNodeIDs)
            {
                Host host = hostDal.GetHostByNode(hyperVOrionNodeId);
                if (host == null)
                {
                    host = new Host()
                    {
                        NodeID = hyperVOrionNodeId,
                        HostStatus = HostStatus.Discovered,
                        ManagedStatus = VimManagedStatus.Unknown,
                        PollingMethod = HostPollingMethod.HyperVProvider,
                        Platform = VirtualizationPlatform.HyperV,
                    };

                    hostDal.InsertUpdateHost(host);
                }
            }
        }
    }
}
