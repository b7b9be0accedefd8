using System;
using System.Collections.Generic;
using System.Net;
using ValteMex.Orion.Core.Models.DiscoveredObjects;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Core.Models.Interfaces;
using ValteMex.Orion.Core.Models.OldDiscoveryModels;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Discovery.Contract.Inventory;
using ValteMex.Orion.Discovery.Contract.PostProcessing;

namespace ValteMex.Orion.Discovery.Contract.DiscoveryPlugin
{
	/// <summary>
	/// A discovery plug-in: the engine takes its activities, the server side builds its job
	/// description from the profile's configuration and stores, loads and imports its results.
	/// </summary>
	public interface IDiscoveryPlugin
	{
		DiscoveryPluginJobDescriptionBase GetJobDescription(DiscoveryConfigurationBase discoveryConfiguration);

		IList<Activity> GetDetectionDefinitions();

		IList<InventoryStep> GetInventoryDefinitions();

		IList<PostProcessingTask> GetPostProcessingTaskDefinition();

		DiscoveryPluginResultBase LoadResults(int profileID);

		void StoreDiscoveryResult(DiscoveryResultBase result);

		void ImportResults(DiscoveryResultBase discoveryResult, Action<string, double> logAction);

		/// <summary>
		/// The plug-in's configuration, job description and result types, for serialization.
		/// </summary>
		List<Type> GetKnownTypes();

		string GetImportPhaseName();

		DiscoveryPluginResultBase FilterOutItemsFromIgnoreList(DiscoveryResultBase pluginResultBase);

		DiscoveryPluginResultBase CreatePluginResultFromOldDiscoveryResult(DiscoveryResult oldResult);
	}

	/// <summary>
	/// A plug-in that edits the whole discovery result on the server before it is shown.
	/// </summary>
	public interface IBussinessLayerPostProcessing
	{
		void ProcessDiscoveryResult(DiscoveryResultBase result);
	}

	/// <summary>
	/// A plug-in that turns a scheduled discovery run into its profile result.
	/// </summary>
	public interface IScheduledResultConvertor
	{
		DiscoveryPluginResultBase GetProfileResultFromDiscoveryRun(DiscoveryRun discoveryRun, DiscoveryJobContext jobContext);
	}

	/// <summary>
	/// A plug-in that takes part in one-time (single node) discovery.
	/// </summary>
	public interface IOneTimeJobSupport
	{
		DiscoveryPluginConfigurationBase GetOneTimeJobConfiguration(int? nodeId, IPAddress ip, List<Credential> credentials);

		void GetDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId);

		Dictionary<string, int> UpdateDiscoveredResourcesManagedStatus(DiscoveredObjectTree treeOfSelection, int nodeId);

		IEnumerable<IDiscoveredObjectGroup> GetDiscoveredObjectGroups();

		IEnumerable<ISelectionType> GetSelectionTypes();
	}
}
