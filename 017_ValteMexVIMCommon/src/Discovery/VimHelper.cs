using System;
using System.Data.SqlClient;
using ValteMex.Orion.Common;
using ValteMex.Orion.Core.Common.Models;

namespace ValteMex.VIM.Common
{
	public static class VimHelper
	{
		/// <summary>
		/// The Orion entity type of a VMware server by its product name: "Orion.VIM.Hosts" for an
		/// ESX or ESXi host, "Orion.VIM.VCenters" for a vCenter (VirtualCenter) server, else null.
		/// </summary>
		public static string GetVmwareEntityType(string productName)
		{
			if (string.IsNullOrEmpty(productName))
				return null;
			if (productName.IndexOf("ESX", StringComparison.OrdinalIgnoreCase) >= 0)
				return "Orion.VIM.Hosts";
			if (productName.IndexOf("vCenter", StringComparison.OrdinalIgnoreCase) >= 0 || productName.IndexOf("VirtualCenter", StringComparison.OrdinalIgnoreCase) >= 0)
				return "Orion.VIM.VCenters";
			return null;
		}
	}

	public static class OrionNodeHelper
	{
		// node pollers whose figures an ESX host gets from the vSphere API instead
		private static readonly string[] InvalidPollerTypesForEsx = { "N.Cpu.", "N.Memory." };

		/// <summary>
		/// True for a node poller of CPU or memory figures, which an ESX host gets through the
		/// vSphere API; polling them as well would give the node its figures twice.
		/// </summary>
		public static bool IsInvalidPollerTypeForEsx(string pollerType)
		{
			if (string.IsNullOrEmpty(pollerType))
				return false;
			foreach (string prefix in InvalidPollerTypesForEsx)
			{
				if (pollerType.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
					return true;
			}
			return false;
		}

		/// <summary>
		/// Deletes the node's pollers that <see cref="IsInvalidPollerTypeForEsx"/> rejects, when the node is an ESX host.
		/// </summary>
		public static void DeleteInvalidPollersForEsxHost(Node node)
		{
			if (node == null || !string.Equals(node.EntityType, "Orion.VIM.Hosts", StringComparison.OrdinalIgnoreCase))
				return;
			foreach (string prefix in InvalidPollerTypesForEsx)
			{
				using (SqlCommand command = SqlHelper.GetTextCommand("DELETE FROM Pollers WHERE NetObjectType = 'N' AND NetObjectID = @nodeId AND PollerType LIKE @prefix"))
				{
					command.Parameters.AddWithValue("@nodeId", node.ID);
					command.Parameters.AddWithValue("@prefix", prefix + "%");
					SqlHelper.ExecuteNonQuery(command);
				}
			}
		}
	}
}
