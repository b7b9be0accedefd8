using System.Collections.Generic;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.Data
{
	/// <summary>
	/// The discovered virtualization servers kept per discovery profile and platform.
	/// </summary>
	public interface IVimDiscoveryDAL
	{
		IEnumerable<VimDiscoveryPluginNode> GetVimDiscoveryPluginNodes(int profileId, VirtualizationPlatform platform);

		void DeleteVimDiscoveryPluginNodes(int profileId, VirtualizationPlatform platform);

		void SaveVimDiscoveryPluginNodes(List<VimDiscoveryPluginNode> nodes);
	}

	/// <summary>
	/// The virtualization hosts Orion polls.
	/// </summary>
	public interface IHostDAL
	{
		Host GetHostByNode(int nodeId);

		void DeleteHost(int hostId, VirtualizationPlatform platform);

		void InsertUpdateHost(Host host);
	}

	/// <summary>
	/// Orion's nodes.
	/// </summary>
	public interface INodeDAL
	{
		Node GetNode(int nodeId);

		void UpdateNode(Node node);

		void UpdateEntityType(int nodeId, string entityType);
	}

	/// <summary>
	/// The vSphere web service address templates discovery tries.
	/// </summary>
	public interface IServiceURIDAL
	{
		IEnumerable<ServiceURI> GetVMServiceURIs();
	}

	/// <summary>
	/// The VMware settings of discovery profiles from before the plug-in configuration.
	/// </summary>
	public interface IMigrationDAL
	{
		bool IsPollEsxEnabled(int profileId);

		IEnumerable<long> GetCredentials(int profileId);
	}
}
