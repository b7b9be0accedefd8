/*
 * Implements VMware vSphere discovery for the Orion discovery framework. It supplies the detection
 * and inventory steps and builds the job description, which carries credentials, web-service URIs
 * and a probe timeout. It turns successfully connected discovery-run endpoints into VIM node
 * records, then stores, reloads or deletes those records per profile through data access objects.
 * It also adjusts Core discovery results and imported Orion nodes for VMware hosts. The
 * constructor must register the data access services first, because most later methods resolve
 * them from ServiceLocator; the conversion of old results is the exception and builds its data
 * access object directly.
 */
using ValteMex.Logging;
using ValteMex.Orion.Core.Common;
using ValteMex.Orion.Core.Common.Indications;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.Models.Interfaces;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.DiscoveryPlugin;
using ValteMex.Orion.Discovery.Contract.Interfaces;
using ValteMex.Orion.Discovery.Contract.Inventory;
using ValteMex.Orion.Discovery.Contract.PostProcessing;
using ValteMex.VIM.Common;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Common.Notification;
using ValteMex.VIM.Data;
using ValteMex.VIM.Data.Db;
using ValteMex.VIM.Data.Linq;
using ValteMex.VIM.DiscoveryPlugin.Activities;
using ValteMex.VIM.DiscoveryPlugin.Deduplication;
using ValteMex.VIM.DiscoveryPlugin.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using ValteMex.VIM.Common.Configuration;
using IDiscoveryPlugin = ValteMex.Orion.Discovery.Contract.DiscoveryPlugin.IDiscoveryPlugin;

namespace ValteMex.VIM.DiscoveryPlugin
{
    /// <summary>
    /// A single class serves every plugin contract the framework asks for: result handling,
    /// duplicate detection and merging, migration, post-processing, conversion of older results and
    /// one-time jobs.
    /// </summary>
    public class VimDiscoveryPlugin : IDiscoveryPlugin, IResultManagement, IDuplicateDetectorProvider, IDiscoveryMigration, IBussinessLayerPostProcessing, IScheduledResultConvertor, IDuplicateMergeProvider, IOneTimeJobSupport
    {
        /// <summary>
        /// Settings key read by GetESXTimeoutSetting; when the setting is absent or not an integer,
        /// the caller's default is used instead.
        /// </summary>
        private const string ESX_TIMEOUT_SETTING_NAME = "SWNetPerfMon-Settings-ESX API Timeout";
        private Log log = new Log();

        /// <summary>
        /// Runs the service registration on every construction, so the IVimDiscoveryDAL,
        /// IServiceURIDAL and IMigrationDAL lookups in the other methods can succeed.
        /// </summary>
        public VimDiscoveryPlugin()
        {
            InitializeServiceLocator();
        }

        /// <summary>
        /// Pairs an interface type with its implementation for container.Load; the generic
        /// constraint makes the compiler reject an implementation that is not assignable to the
        /// interface.
        /// </summary>
        internal static KeyValuePair<Type, Type> GetTypes<TInterface, TImplementation>()
            where TImplementation : TInterface
        {
            return new KeyValuePair<Type, Type>(typeof(TInterface), typeof(TImplementation));
        }

        /// <summary>
        /// Has two paths: if the locator is already initialized, it replaces the three data access
        /// services with new instances; otherwise it builds a container outside the lock and
        /// initializes the locator under the lock.
        /// </summary>
        private void InitializeServiceLocator()
        {
            lock (ServiceLocator.SyncRoot)
            {
                if (ServiceLocator.IsInitialized)
                {
                    // Passing true to Activator.CreateInstance lets it use a non-public
                    // parameterless constructor of the data access class.
                    ServiceLocator.AddOrReplaceService<IVimDiscoveryDAL>((IVimDiscoveryDAL)Activator.CreateInstance(typeof(VimDiscoveryDAL), true));
                    ServiceLocator.AddOrReplaceService<IServiceURIDAL>((IServiceURIDAL)Activator.CreateInstance(typeof(ServiceURIDAL), true));
                    ServiceLocator.AddOrReplaceService<IMigrationDAL>((IMigrationDAL)Activator.CreateInstance(typeof(MigrationDAL), true));
                    return;
                }
            }

            KeyValuePair<Type, Type>[] types =
                    {
                        GetTypes<IVimDiscoveryDAL, VimDiscoveryDAL>(),
                        GetTypes<IServiceURIDAL, ServiceURIDAL>(),
                        GetTypes<IMigrationDAL, MigrationDAL>()
                    };

            ServiceContainer container = new ServiceContainer();
            container.Initialize();
            container.Load(types);

            // The second check covers another caller initializing the locator between the two
            // locks; in that case the container built here is not installed.
            lock (ServiceLocator.SyncRoot)
            {
                if (!ServiceLocator.IsInitialized)
                {
                    ServiceLocator.Initialize(container, false);
                }
            }
        }

        public IList<Activity> GetDetectionDefinitions()
        {
            // A new list is built on each call, so callers cannot share or alter one stored
            // instance.
            return new List<Activity>() { new VimDetection() };
        }

        public string GetImportPhaseName()
        {
            return "Node import";
        }

        public IList<InventoryStep> GetInventoryDefinitions()
        {
            return new List<InventoryStep> { new VimInventory() };
        }

        /// <summary>
        /// int.TryParse returns false for null or non-numeric text, so "5000" yields 5000, while a
        /// missing value or "abc" yields defValue.
        /// </summary>
        private static int GetESXTimeoutSetting(int defValue)
        {
            string val = Orion.Core.Common.SettingsDAL.Get(ESX_TIMEOUT_SETTING_NAME);
            int result;
            return int.TryParse(val, out result) ? result : defValue;
        }

        /// <summary>
        /// Throws when the discovery configuration has no VIM part, and otherwise copies the enable
        /// flag, each resolvable selected credential and all stored VMware service URIs into a new
        /// job description.
        /// </summary>
        public DiscoveryPluginJobDescriptionBase GetJobDescription(DiscoveryConfigurationBase discoveryConfiguration)
        {
            log.Debug("VIM GetJobDescription started.");

            var vimConfig = discoveryConfiguration.GetDiscoveryPluginConfiguration<VimDiscoveryPluginConfiguration>();
            if (vimConfig == null)
            {
                throw new InvalidOperationException("Unable to get VIM configuration part.");
            }

            var description = new VimDiscoveryPluginJobDescription();
            // 3000 is used only when the stored ESX timeout setting is missing or cannot be
            // parsed.
            description.ProbeTimeout = GetESXTimeoutSetting(3000);
            description.IsDiscoveryForVimEnabled = vimConfig.IsDiscoveryForVimEnabled;

            var credentialManager = new Orion.Core.SharedCredentials.CredentialManager();
            log.DebugFormat("Selected {0} credentials.", vimConfig.SelectedVmWareCredentials.Count);
            // Credentials are looked up under the "VIM" owner by ID; an ID with no match is logged
            // and skipped, so the description can hold fewer credentials than were selected.
            foreach (var cred in vimConfig.SelectedVmWareCredentials)
            {
                var vmWareCredential = credentialManager.GetCredential<Orion.Core.SharedCredentials.Credentials.UsernamePasswordCredential>("VIM", (int)cred);
                if (vmWareCredential != null)
                {
                    description.SelectedVmWareCredentials.Add(new VimCredentials()
                    {
                        Id = vmWareCredential.ID.Value,
                        Login = vmWareCredential.Username,
                        Password = vmWareCredential.Password,
                    });
                }
                else
                {
                    log.Error("Credentials with ID = " + cred + " not found.");
                }
            }

            var vimData = ServiceLocator.GetService<IServiceURIDAL>();
            var vmSeviceUris = vimData.GetVMServiceURIs();
            // Each stored URI becomes a VimServiceUri with the same Id, which lets results refer
            // back to it through ServiceUriId.
            description.WebServiceURIs = vmSeviceUris.Select(uri => new VimServiceUri { Id = uri.Id, Uri = uri.URI }).ToList();
            log.Debug("VIM GetJobDescription finished.");
            return description;
        }

        /// <summary>
        /// Returns the plugin-specific types that travel inside the configuration and the job
        /// description.
        /// </summary>
        public List<Type> GetKnownTypes()
        {
            return new List<Type>()
            {
                typeof(VimDiscoveryPluginConfiguration),
                typeof(VimDiscoveryPluginJobDescription),
                typeof(VimCredentials),
                typeof(VimServiceUri),
            };
        }

        public IList<PostProcessingTask> GetPostProcessingTaskDefinition()
        {
            return new List<PostProcessingTask>();
        }

        /// <summary>
        /// Keeps only endpoints whose first VMwareVSphereService protocol exists and reports a
        /// successful connection. It then maps each one to a node record that carries the service
        /// URI, credential and device details.
        /// </summary>
        public DiscoveryPluginResultBase GetProfileResultFromDiscoveryRun(DiscoveryRun discoveryRun, DiscoveryJobContext jobContext)
        {
            log.Debug("Loading result from discovery run");
            var entities =
                    from endpoint in discoveryRun.Endpoints
                    select new
                               {
                                   Endpoint = endpoint,
                                   ProtocolInfo = endpoint.GetFirstProtocolOfType<VMwareVSphereService>(),
                                   FeatureInfo = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>()
                               } into a
                    where a.ProtocolInfo != null && a.ProtocolInfo.SuccessfullyConnected
                    select a;

            // entities is a deferred query, so this Count enumerates the endpoints once, and
            // AddRange below enumerates them again.
            log.DebugFormat("Number of valid devices: {0}", entities.Count());

            // An endpoint may connect without reporting a VMwareVSphereDevice feature; valid then
            // substitutes this empty device, so the property reads below get the device's default
            // values instead of dereferencing null.
            var dummyDevice = new VMwareVSphereDevice();
            Func<VMwareVSphereDevice, VMwareVSphereDevice> valid = orig => orig ?? dummyDevice;
            var result = new VimDiscoveryPluginResult
            {
                ProfileId = jobContext.ProfileId,
                Nodes = new List<VimDiscoveryPluginNode>()
            };

            var nodes = from input in entities
                        select new VimDiscoveryPluginNode
                        {
                            // Id stays null because the record has not been saved yet.
                            Id = null,
                            ServiceUriId = input.ProtocolInfo.UriId,
                            CredentialId = input.ProtocolInfo.CredentialId,

                            IsVMWareEsx = valid(input.FeatureInfo).IsESX,
                            ParentVCenterIp = valid(input.FeatureInfo).ParentVcenterIP,
                            ProductName = valid(input.FeatureInfo).ProductName,
                            ProductVersion = valid(input.FeatureInfo).ProductVersion,
                            IpAddresses = valid(input.FeatureInfo).IpAddresses,

                            NodeId = input.Endpoint.GetNodeID() ?? -1,
                            ProfileId = jobContext.ProfileId ?? -1,

                            Platform = VirtualizationPlatform.VMware
                        };

            result.Nodes.AddRange(nodes);

            return result;
        }

        /// <summary>
        /// Needs both the Core and the VIM parts of the result; if either is missing, it logs and
        /// returns without changes. The log parameter hides the field, so the logger is reached
        /// through this.log.
        /// </summary>
        public void ImportResults(DiscoveryResultBase discoveryResult, Action<string, double> log)
        {
            var discoveryPluginResultBase = discoveryResult.GetPluginResultOfType<CoreDiscoveryPluginResult>();
            if (discoveryPluginResultBase == null)
            {
                this.log.ErrorFormat("VIM Discovery - result from Core not found.");
                return;
            }

            var vimDiscoveryResult = discoveryResult.GetPluginResultOfType<VimDiscoveryPluginResult>();
            if (vimDiscoveryResult == null)
            {
                this.log.ErrorFormat("VIM Discovery - result from VIM not found.");
                return;
            }

            var createdNodesMap = new Dictionary<int, int>();

            // Each VIM node is matched to a Core discovered node by NodeID, and that node must
            // carry an Orion node ID that exists in the database. Nodes failing any of these
            // checks are logged and left out of createdNodesMap.
            foreach (var vimNode in vimDiscoveryResult.Nodes)
            {
                var discoveryNodeId = vimNode.NodeId;
                //Lookup the DiscoveryNode ID for this VIM node from the Orion Node Map
                var node = discoveryPluginResultBase.DiscoveredNodes.FirstOrDefault(item => item.NodeID == discoveryNodeId);
                if (node == null)
                {
                    this.log.WarnFormat("VIM Discovery - Orion node {0} not found", discoveryNodeId);
                    continue;
                }

                if (node.OrionNodeId == null)
                {
                    this.log.WarnFormat("VIM Discovery - provided Orion node {0} has no ID.", discoveryNodeId);
                    continue;
                }

                //FB325957 Unify VMware ESX and vCenter vendor icons (6876)
                var orionNode = NodeDAL.GetNode(node.OrionNodeId.Value);
                if (orionNode == null)
                {
                    this.log.WarnFormat("VIM Discovery - provided Orion node {0} not found in database.", node.OrionNodeId);
                    continue;
                }

                // Every matched Orion node gets the shared VMware vendor name and icon, whether it
                // is an ESX host or a vCenter.
                orionNode.VendorIcon = "6876.gif";
                orionNode.Vendor = "VMware Inc.";
                NodeDAL.UpdateNode(orionNode, false);

                // The entity type is changed only when the product name is non-empty and VimHelper
                // maps it to a non-empty type.
                if (!string.IsNullOrEmpty(vimNode.ProductName))
                {
                    var entityType = VimHelper.GetVmwareEntityType(vimNode.ProductName);
                    if (!string.IsNullOrEmpty(entityType))
                    {
                        NodeDAL.UpdateEntityType(orionNode.ID, entityType);
                    }
                }

                // Maps the discovery node ID to the Orion node ID; a second VIM node with the same
                // NodeId makes Dictionary.Add throw, which ends the import before the indication
                // is published.
                createdNodesMap.Add(discoveryNodeId, node.OrionNodeId.Value);
            }

            // The condition counts VIM nodes, not mapped ones. If three VIM nodes are all skipped,
            // an indication with an empty map is still published.
            if (vimDiscoveryResult.Nodes.Count > 0)
            {
                try
                {
                    DiscoveryImportVimIndication indication =
                      new DiscoveryImportVimIndication(IndicationType.DISCOVERY_IMPORT_VIM_INDICATION,
                        vimDiscoveryResult.ProfileId ?? -1, createdNodesMap);
                    new IndicationPublisher().ReportIndication(indication);
                    this.log.DebugFormat("DiscoveryImportVimIndication published with profile {0}.", vimDiscoveryResult.ProfileId);
                }
                catch (Exception err)
                {
                    // A publishing failure is logged and not rethrown, so the node updates above
                    // stay in place.
                    this.log.Error("Exception occured when publishing found VMNodes.", err);
                }
            }
        }

        /// <summary>
        /// Rebuilds the VIM part of a profile's result from its stored VMware node records.
        /// </summary>
        public DiscoveryPluginResultBase LoadResults(int profileID)
        {
            log.DebugFormat("Loading results from profile {0}", profileID);
            var result = new VimDiscoveryPluginResult { ProfileId = profileID };
            var vimData = ServiceLocator.GetService<IVimDiscoveryDAL>();

            var nodes = vimData.GetVimDiscoveryPluginNodes(profileID, VirtualizationPlatform.VMware);
            result.Nodes = nodes.ToList();
            return result;
        }

        /// <summary>
        /// Throws if the VIM part is missing, but returns quietly when it has no profile ID,
        /// because records are stored per profile.
        /// </summary>
        public void StoreDiscoveryResult(DiscoveryResultBase result)
        {
            var castResult = result.GetPluginResultOfType<VimDiscoveryPluginResult>();

            if (castResult == null)
                throw new InvalidOperationException("VIM part of result is missing");

            if (!castResult.ProfileId.HasValue)
                return;

            var profileID = castResult.ProfileId.Value;
            log.DebugFormat("Storing results to profile {0} - number of results {1}.", profileID, castResult.Nodes.Count);
            var vimData = ServiceLocator.GetService<IVimDiscoveryDAL>();

            // Deleting before saving replaces the profile's VMware records; in the reverse order,
            // the delete would remove the freshly saved nodes.
            vimData.DeleteVimDiscoveryPluginNodes(profileID, VirtualizationPlatform.VMware);
            vimData.SaveVimDiscoveryPluginNodes(castResult.Nodes);
        }

        /// <summary>
        /// Removes only the VMware-platform VIM node records of the profile.
        /// </summary>
        void IResultManagement.DeleteResultsForProfile(int profileId)
        {
            log.DebugFormat("VIM Discovery plugin - delete information for profile {0}.", profileId);
            var vimData = ServiceLocator.GetService<IVimDiscoveryDAL>();
            vimData.DeleteVimDiscoveryPluginNodes(profileId, VirtualizationPlatform.VMware);
        }

        public IEnumerable<IDuplicateDetector> CreateDetectors()
        {
            return new[] { new VimDuplicateDetector() };
        }

        /// <summary>
        /// Builds a VIM configuration for an existing profile from migration data: the poll-ESX
        /// flag becomes the enable flag, and the profile's credential IDs become the selected
        /// credentials. It then serializes the configuration for this plugin.
        /// </summary>
        string IDiscoveryMigration.GetDiscoveryConfiguration(int profileID)
        {
            log.InfoFormat("Migrate VIM configuration for profile {0}", profileID);
            var config = new VimDiscoveryPluginConfiguration();
            config.IsDiscoveryForVimEnabled = false;
            config.SelectedVmWareCredentials = new List<long>();

            var migrationDal = ServiceLocator.GetService<IMigrationDAL>();

            bool isPollESX = migrationDal.IsPollEsxEnabled(profileID);
            config.IsDiscoveryForVimEnabled = isPollESX;

            var credentialIDs = migrationDal.GetCredentials(profileID);
            config.SelectedVmWareCredentials.AddRange(credentialIDs);

            return DiscoveryPluginConfigurationSerializer.Serialize(this, config);
        }

        /// <summary>
        /// Processes the discovery result.
        /// Gets Core part of the result. Updates Core discovery result for discovered nodes.
        /// Gets VIM part of the result. Removes Virtualization pollers for ESX hosts to avoid duplicated poller issues on monitoring engine.
        /// </summary>
        /// <param name="result">
        /// The result.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// result is a null
        /// </exception>
        public void ProcessDiscoveryResult(DiscoveryResultBase result)
        {
            if (result == null)
                throw new ArgumentNullException();

            // A missing Core part throws, while a missing VIM part below only ends processing
            // early.
            var castResult = result.GetPluginResultOfType<CoreDiscoveryPluginResult>();
            if (castResult == null)
                throw new NullReferenceException("core part of result is missing");

            // get vim part of discovery
            var vimResult = result.GetPluginResultOfType<VimDiscoveryPluginResult>();

            // skip because run doesn't have vim part - discovery was run withoud vim part
            if (vimResult == null)
                return;

            // actualNode is a local copy of the node ID, captured by both the lookup lambda and
            // the poller predicate; Core nodes without a VIM record are left unchanged.
            foreach (var node in castResult.DiscoveredNodes)
            {
                Predicate<Orion.Core.Models.DiscoveredObjects.DiscoveredPoller> pollerMatch = null;

                int actualNode = node.NodeID;
                VimDiscoveryPluginNode foundVim = vimResult.Nodes.FirstOrDefault(item => item.NodeId == actualNode);

                if (foundVim == null)
                    continue;
                //the information about MachineType should take care of icon 6876.gif
                if (foundVim.IsVMWareEsx != null)
                {
                    // true gives "VMware ESX Server" and false gives "VMware vCenter Server"; a
                    // null IsVMWareEsx leaves the machine type, vendor and icon unchanged.
                    node.MachineType = foundVim.IsVMWareEsx.Value
                        ? "VMware ESX Server"
                        : "VMware vCenter Server";
                    node.Vendor = "VMware Inc.";
                    // FB325957 Unify VMware ESX and vCenter vendor icons (6876)
                    node.VendorIcon = "6876.gif";
                }
                var entityType = VimHelper.GetVmwareEntityType(foundVim.ProductName);
                // The comparison ignores case, and a null entity type compares unequal, so only
                // nodes mapped to Orion.VIM.Hosts lose pollers.
                if (string.Compare(entityType, "Orion.VIM.Hosts", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    // Removes the pollers that belong to this node, with net object type "N",
                    // whose poller type OrionNodeHelper reports as invalid for ESX. Pollers of
                    // other nodes and valid types stay.
                    castResult.DiscoveredPollers.RemoveAll(pollerMatch ??
                        (pollerMatch = poller => poller.NetObjectID == actualNode && string.Compare(poller.NetObjectType, "N", StringComparison.OrdinalIgnoreCase) == 0 && OrionNodeHelper.IsInvalidPollerTypeForEsx(poller.PollerType)));
                }
            }
        }


        /// <summary>
        /// Reads the VMware records stored for the old result's profile and keeps those whose
        /// NodeId occurs among its discovery nodes. For example, stored NodeIds {4, 7, 9} and
        /// discovery nodes {4, 9} keep 4 and 9.
        /// </summary>
        public DiscoveryPluginResultBase CreatePluginResultFromOldDiscoveryResult(Orion.Core.Models.OldDiscoveryModels.DiscoveryResult oldResult)
        {
            var newPluginResult = new VimDiscoveryPluginResult();
            // The data access object is created directly here rather than taken from
            // ServiceLocator.
            var vimDAL = new VimDiscoveryDAL();

            IEnumerable<VimDiscoveryPluginNode> vimResult = vimDAL.GetVimDiscoveryPluginNodes(oldResult.ProfileID, VirtualizationPlatform.VMware);

            //Filter the nodes. Remove all nodes with NodeId that is not in DiscoveryNodes
            var discoNodeIDsMap = new System.Collections.Generic.HashSet<int>(oldResult.DiscoveryNodes.Select(item => item.NodeID));
            IEnumerable<VimDiscoveryPluginNode> filteredNodes = vimResult.Where(item => discoNodeIDsMap.Contains(item.NodeId));

            newPluginResult.Nodes.AddRange(filteredNodes);

            return newPluginResult;
        }

        /// <summary>
        /// Returns the VIM part as it is, or null when the result has none.
        /// </summary>
        public DiscoveryPluginResultBase FilterOutItemsFromIgnoreList(Orion.Core.Models.Discovery.DiscoveryResultBase pluginResultBase)
        {
            // we don't have ip/mac we can match on - all virtualization are added anyway
            return pluginResultBase.GetPluginResultOfType<VimDiscoveryPluginResult>();
        }


        public IEnumerable<IDuplicateMerge> CreateMergeObjects()
        {
            return new[] { new VimDuplicationMerge() };
        }

        /// <summary>
        /// Returns an empty array, so the plugin contributes no object groups.
        /// </summary>
        public IEnumerable<IDiscoveredObjectGroup> GetDiscoveredObjectGroups()
        {
            return new IDiscoveredObjectGroup[]
                   {
                   };
        }

        public void GetDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId)
        {
            // nothing to do, no resources                
        }

        /// <summary>
        /// Returns a new configuration with an empty credential list; IsDiscoveryForVimEnabled
        /// keeps its default value.
        /// </summary>
        public DiscoveryPluginConfigurationBase GetOneTimeJobConfiguration(int? nodeId, System.Net.IPAddress ip, List<Orion.Core.SharedCredentials.Credential> credentials)
        {
            return new VimDiscoveryPluginConfiguration() { SelectedVmWareCredentials = new List<long>() };
        }

        public IEnumerable<ISelectionType> GetSelectionTypes()
        {
            // Returns an empty array, so the plugin offers no selection types.
            return new ISelectionType[0];
        }

        /// <summary>
        /// Loads the node by ID and has OrionNodeHelper delete its pollers that are invalid for an
        /// ESX host. It returns an empty dictionary, reporting no managed-status counts.
        /// </summary>
        public Dictionary<string, int> UpdateDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId)
        {
            var node = NodeDAL.GetNode(nodeId);
            OrionNodeHelper.DeleteInvalidPollersForEsxHost(node);

            return new Dictionary<string, int>();
        }
    }
}
