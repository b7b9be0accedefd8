/*
 * Data access for the Orion Nodes table and the VIM tables for discovered servers, service address
 * templates, old discovery profiles, hosts and notifications. Each method builds a parameterized
 * text command through SqlHelper, runs it, and maps result columns by position. Reads turn DBNull
 * into null through "as string" or an IsDBNull check. Writes turn null into DBNull.Value. The
 * classes keep no state between calls, and each call opens its own command.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using ValteMex.Orion.Common;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.VIM.Common.Discovery;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Common.Notification;

namespace ValteMex.VIM.Data
{
	/// <summary>
	/// Orion's Nodes table: static calls, and the same as <see cref="INodeDAL"/> for the service locator.
	/// </summary>
	public class NodeDAL : INodeDAL
	{
		/// <summary>
		/// Internal, so code outside this assembly cannot create an instance; the static members
		/// need no instance at all.
		/// </summary>
		internal NodeDAL()
		{
		}

		/// <summary>
		/// The node, or null when there is none of that ID.
		/// </summary>
		public static Node GetNode(int nodeId)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT NodeID, ObjectSubType, MachineType, EntityType, Vendor, VendorIcon FROM Nodes WHERE NodeID = @id"))
			{
				command.Parameters.AddWithValue("@id", nodeId);
				using (IDataReader reader = SqlHelper.ExecuteReader(command))
				{
					// Only the first row is read, and any further rows with that NodeID are
					// ignored.
					if (!reader.Read())
						return null;
					// Columns are read by ordinal, so the order here must follow the SELECT list;
					// "as string" gives null for a NULL column.
					return new Node
					{
						ID = Convert.ToInt32(reader[0]),
						ObjectSubType = reader[1] as string,
						MachineType = reader[2] as string,
						EntityType = reader[3] as string,
						Vendor = reader[4] as string,
						VendorIcon = reader[5] as string
					};
				}
			}
		}

		/// <summary>
		/// Writes the node's machine type, entity type, vendor and icon; with <paramref name="logEvent"/>
		/// an event records the change.
		/// </summary>
		public static void UpdateNode(Node node, bool logEvent)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("UPDATE Nodes SET MachineType = @machineType, EntityType = @entityType, Vendor = @vendor, VendorIcon = @vendorIcon WHERE NodeID = @id"))
			{
				// A parameter whose Value is null counts as not supplied in ADO.NET, so null
				// properties are written as DBNull.Value, which stores NULL.
				command.Parameters.AddWithValue("@machineType", (object)node.MachineType ?? DBNull.Value);
				command.Parameters.AddWithValue("@entityType", (object)node.EntityType ?? DBNull.Value);
				command.Parameters.AddWithValue("@vendor", (object)node.Vendor ?? DBNull.Value);
				command.Parameters.AddWithValue("@vendorIcon", (object)node.VendorIcon ?? DBNull.Value);
				// An ID with no row updates nothing, and this method reports nothing in that case.
				command.Parameters.AddWithValue("@id", node.ID);
				SqlHelper.ExecuteNonQuery(command);
			}
			// The event is written after the update, so it is skipped if the update throws; it is
			// still written when no row matched the ID.
			if (logEvent)
			{
				using (SqlCommand command = SqlHelper.GetTextCommand("INSERT INTO Events (EventTime, EventType, Message) VALUES (@time, 0, @message)"))
				{
					// The time is passed as local-time text in the form year-month-day
					// hour:minute:second on a 24-hour clock.
					command.Parameters.AddWithValue("@time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
					// For node 12 the message is "Node 12 changed.".
					command.Parameters.AddWithValue("@message", "Node " + node.ID + " changed.");
					SqlHelper.ExecuteNonQuery(command);
				}
			}
		}

		public static void UpdateEntityType(int nodeId, string entityType)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("UPDATE Nodes SET EntityType = @entityType WHERE NodeID = @id"))
			{
				command.Parameters.AddWithValue("@entityType", entityType);
				command.Parameters.AddWithValue("@id", nodeId);
				SqlHelper.ExecuteNonQuery(command);
			}
		}

		/// <summary>
		/// The interface members forward to the static methods, so both ways of calling run the
		/// same SQL.
		/// </summary>
		Node INodeDAL.GetNode(int nodeId)
		{
			return GetNode(nodeId);
		}

		/// <summary>
		/// Through the interface an update never writes an event.
		/// </summary>
		void INodeDAL.UpdateNode(Node node)
		{
			UpdateNode(node, false);
		}

		void INodeDAL.UpdateEntityType(int nodeId, string entityType)
		{
			UpdateEntityType(nodeId, entityType);
		}
	}
}

namespace ValteMex.VIM.Data.Db
{
	/// <summary>
	/// Discovered virtualization servers per profile, table VIM_DiscoveryPluginNodes.
	/// </summary>
	public class VimDiscoveryDAL : IVimDiscoveryDAL
	{
		public VimDiscoveryDAL()
		{
		}

		/// <summary>
		/// Returns an empty list when the profile has no stored servers of that platform; rows come
		/// back in ascending ID order.
		/// </summary>
		public IEnumerable<VimDiscoveryPluginNode> GetVimDiscoveryPluginNodes(int profileId, VirtualizationPlatform platform)
		{
			var nodes = new List<VimDiscoveryPluginNode>();
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT ID, NodeID, ProfileID, Platform, ServiceURIID, CredentialID, IsVMwareESX, ParentVCenterIP, ProductName, ProductVersion, IPAddresses " +
				"FROM VIM_DiscoveryPluginNodes WHERE ProfileID = @profileId AND Platform = @platform ORDER BY ID"))
			{
				command.Parameters.AddWithValue("@profileId", profileId);
				// The platform is compared as its integer value, so the enum numbers must match
				// those stored in the Platform column.
				command.Parameters.AddWithValue("@platform", (int)platform);
				using (IDataReader reader = SqlHelper.ExecuteReader(command))
				{
					while (reader.Read())
					{
						// IPAddresses is stored as one comma-joined string: "a,b" gives two items,
						// and NULL or "" gives an empty list; items are not trimmed, so "a, b"
						// yields " b".
						string addresses = reader[10] as string;
						nodes.Add(new VimDiscoveryPluginNode
						{
							Id = Convert.ToInt64(reader[0]),
							NodeId = Convert.ToInt32(reader[1]),
							ProfileId = Convert.ToInt32(reader[2]),
							Platform = (VirtualizationPlatform)Convert.ToInt32(reader[3]),
							ServiceUriId = Convert.ToInt64(reader[4]),
							CredentialId = reader.IsDBNull(5) ? (long?)null : Convert.ToInt64(reader[5]),
							IsVMWareEsx = reader.IsDBNull(6) ? (bool?)null : Convert.ToInt32(reader[6]) != 0,
							ParentVCenterIp = reader[7] as string,
							ProductName = reader[8] as string,
							ProductVersion = reader[9] as string,
							IpAddresses = string.IsNullOrEmpty(addresses) ? new List<string>() : addresses.Split(',').ToList()
						});
					}
				}
			}
			// The whole list is built before the reader closes, so callers never hold an open
			// reader.
			return nodes;
		}

		public void DeleteVimDiscoveryPluginNodes(int profileId, VirtualizationPlatform platform)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("DELETE FROM VIM_DiscoveryPluginNodes WHERE ProfileID = @profileId AND Platform = @platform"))
			{
				command.Parameters.AddWithValue("@profileId", profileId);
				command.Parameters.AddWithValue("@platform", (int)platform);
				SqlHelper.ExecuteNonQuery(command);
			}
		}

		/// <summary>
		/// Inserts each node and sets its <see cref="VimDiscoveryPluginNode.Id"/> to the new row's ID.
		/// </summary>
		public void SaveVimDiscoveryPluginNodes(List<VimDiscoveryPluginNode> nodes)
		{
			// Each node runs its own INSERT, and the Ids are set in list order as the rows are
			// written.
			foreach (VimDiscoveryPluginNode node in nodes)
			{
				using (SqlCommand command = SqlHelper.GetTextCommand("INSERT INTO VIM_DiscoveryPluginNodes (NodeID, ProfileID, Platform, ServiceURIID, CredentialID, IsVMwareESX, ParentVCenterIP, ProductName, ProductVersion, IPAddresses) " +
					"VALUES (@nodeId, @profileId, @platform, @uriId, @credentialId, @isEsx, @parent, @productName, @productVersion, @addresses); SELECT SCOPE_IDENTITY();"))
				{
					command.Parameters.AddWithValue("@nodeId", node.NodeId);
					command.Parameters.AddWithValue("@profileId", node.ProfileId);
					command.Parameters.AddWithValue("@platform", (int)node.Platform);
					command.Parameters.AddWithValue("@uriId", node.ServiceUriId);
					command.Parameters.AddWithValue("@credentialId", (object)node.CredentialId ?? DBNull.Value);
					// Stored as 1, 0 or NULL, matching the read side, where any nonzero value
					// means true.
					command.Parameters.AddWithValue("@isEsx", node.IsVMWareEsx.HasValue ? (object)(node.IsVMWareEsx.Value ? 1 : 0) : DBNull.Value);
					command.Parameters.AddWithValue("@parent", (object)node.ParentVCenterIp ?? DBNull.Value);
					command.Parameters.AddWithValue("@productName", (object)node.ProductName ?? DBNull.Value);
					command.Parameters.AddWithValue("@productVersion", (object)node.ProductVersion ?? DBNull.Value);
					// This is the reverse of the split on read; an empty list is stored as "",
					// which reads back as an empty list, while null is stored as NULL.
					command.Parameters.AddWithValue("@addresses", node.IpAddresses == null ? (object)DBNull.Value : string.Join(",", node.IpAddresses));
					node.Id = Convert.ToInt64(SqlHelper.ExecuteScalar(command));
				}
			}
		}
	}

	/// <summary>
	/// vSphere web service address templates, table VIM_ServiceURIs.
	/// </summary>
	public class ServiceURIDAL : IServiceURIDAL
	{
		internal ServiceURIDAL()
		{
		}

		public IEnumerable<ServiceURI> GetVMServiceURIs()
		{
			var uris = new List<ServiceURI>();
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT ID, URI FROM VIM_ServiceURIs ORDER BY ID"))
			using (IDataReader reader = SqlHelper.ExecuteReader(command))
			{
				while (reader.Read())
					uris.Add(new ServiceURI { Id = Convert.ToInt64(reader[0]), URI = reader[1] as string });
			}
			return uris;
		}
	}

	/// <summary>
	/// The VMware settings of old discovery profiles: VIM_OldDiscoveryProfiles and VIM_OldDiscoveryProfileCredentials.
	/// </summary>
	public class MigrationDAL : IMigrationDAL
	{
		internal MigrationDAL()
		{
		}

		/// <summary>
		/// Returns false for a missing profile (null scalar), a NULL column (DBNull) or 0; any
		/// other number gives true.
		/// </summary>
		public bool IsPollEsxEnabled(int profileId)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT PollEsx FROM VIM_OldDiscoveryProfiles WHERE ProfileID = @profileId"))
			{
				command.Parameters.AddWithValue("@profileId", profileId);
				object value = SqlHelper.ExecuteScalar(command);
				return value != null && value != DBNull.Value && Convert.ToInt32(value) != 0;
			}
		}

		/// <summary>
		/// Returns the credential IDs in ascending order, or an empty list when the profile has
		/// none.
		/// </summary>
		public IEnumerable<long> GetCredentials(int profileId)
		{
			var ids = new List<long>();
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT CredentialID FROM VIM_OldDiscoveryProfileCredentials WHERE ProfileID = @profileId ORDER BY CredentialID"))
			{
				command.Parameters.AddWithValue("@profileId", profileId);
				using (IDataReader reader = SqlHelper.ExecuteReader(command))
				{
					while (reader.Read())
						ids.Add(Convert.ToInt64(reader[0]));
				}
			}
			return ids;
		}
	}
}

namespace ValteMex.VIM.Data.Linq
{
	/// <summary>
	/// Virtualization hosts, table VIM_Hosts.
	/// </summary>
	public class HostDAL : IHostDAL
	{
		internal HostDAL()
		{
		}

		/// <summary>
		/// The host of the node, or null.
		/// </summary>
		public Host GetHostByNode(int nodeId)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT HostID, NodeID, HostName, Platform, HostStatus, ManagedStatus, PollingMethod FROM VIM_Hosts WHERE NodeID = @nodeId"))
			{
				command.Parameters.AddWithValue("@nodeId", nodeId);
				using (IDataReader reader = SqlHelper.ExecuteReader(command))
				{
					// Only the first host row of the node is used.
					if (!reader.Read())
						return null;
					// Status and method columns are cast to enums without a range check;
					// properties not selected keep the values the Host constructor gives them.
					return new Host
					{
						ID = Convert.ToInt32(reader[0]),
						NodeID = Convert.ToInt32(reader[1]),
						HostName = reader[2] as string,
						Platform = (VirtualizationPlatform)Convert.ToInt32(reader[3]),
						HostStatus = (HostStatus)Convert.ToInt32(reader[4]),
						ManagedStatus = (VimManagedStatus)Convert.ToInt32(reader[5]),
						PollingMethod = (HostPollingMethod)Convert.ToInt32(reader[6])
					};
				}
			}
		}

		public void DeleteHost(int hostId, VirtualizationPlatform platform)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("DELETE FROM VIM_Hosts WHERE HostID = @hostId AND Platform = @platform"))
			{
				command.Parameters.AddWithValue("@hostId", hostId);
				command.Parameters.AddWithValue("@platform", (int)platform);
				SqlHelper.ExecuteNonQuery(command);
			}
		}

		/// <summary>
		/// Inserts a host without an ID (and sets its ID), updates one with an ID.
		/// </summary>
		public void InsertUpdateHost(Host host)
		{
			// An ID above zero selects UPDATE, and zero or below selects INSERT. For example, ID 7
			// updates HostID 7, while ID 0 inserts a row and then takes the new identity.
			string sql = host.ID > 0
				? "UPDATE VIM_Hosts SET NodeID = @nodeId, HostName = @hostName, Platform = @platform, HostStatus = @status, ManagedStatus = @managed, PollingMethod = @method WHERE HostID = @hostId"
				: "INSERT INTO VIM_Hosts (NodeID, HostName, Platform, HostStatus, ManagedStatus, PollingMethod) VALUES (@nodeId, @hostName, @platform, @status, @managed, @method); SELECT SCOPE_IDENTITY();";
			using (SqlCommand command = SqlHelper.GetTextCommand(sql))
			{
				command.Parameters.AddWithValue("@nodeId", host.NodeID);
				command.Parameters.AddWithValue("@hostName", (object)host.HostName ?? DBNull.Value);
				command.Parameters.AddWithValue("@platform", (int)host.Platform);
				command.Parameters.AddWithValue("@status", (int)host.HostStatus);
				command.Parameters.AddWithValue("@managed", (int)host.ManagedStatus);
				command.Parameters.AddWithValue("@method", (int)host.PollingMethod);
				// Only the UPDATE text names @hostId, so the parameter is added only there.
				if (host.ID > 0)
				{
					command.Parameters.AddWithValue("@hostId", host.ID);
					SqlHelper.ExecuteNonQuery(command);
				}
				else
				{
					// The scalar is the SCOPE_IDENTITY of the inserted row, written back so the
					// caller's Host now has its ID.
					host.ID = Convert.ToInt32(SqlHelper.ExecuteScalar(command));
				}
			}
		}
	}
}

namespace ValteMex.VIM.Data.Notifications
{
	/// <summary>
	/// The "new virtualization servers found" notification, one per platform, table VIM_Notifications.
	/// </summary>
	public class NotificationsManager : INotificationsManager
	{
		internal NotificationsManager()
		{
		}

		/// <summary>
		/// Adds <paramref name="count"/> to the platform's count of new servers not yet seen by the user.
		/// </summary>
		public void UpdateNewNodesFoundNotification(int count, VirtualizationPlatform platform)
		{
			// The count is added to the stored one rather than replacing it: a stored 3 plus a
			// count of 2 gives 5.
			using (SqlCommand command = SqlHelper.GetTextCommand("UPDATE VIM_Notifications SET NewNodesCount = NewNodesCount + @count, LastChange = @time WHERE Platform = @platform"))
			{
				command.Parameters.AddWithValue("@platform", (int)platform);
				command.Parameters.AddWithValue("@count", count);
				command.Parameters.AddWithValue("@time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
				// When the update reports an affected row, the platform's notification exists and
				// the insert is skipped.
				if (SqlHelper.ExecuteNonQuery(command) > 0)
					return;
			}
			// When no row of the platform was updated, a new row is inserted with this count as
			// its starting value.
			using (SqlCommand command = SqlHelper.GetTextCommand("INSERT INTO VIM_Notifications (Platform, NewNodesCount, LastChange) VALUES (@platform, @count, @time)"))
			{
				command.Parameters.AddWithValue("@platform", (int)platform);
				command.Parameters.AddWithValue("@count", count);
				command.Parameters.AddWithValue("@time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
				SqlHelper.ExecuteNonQuery(command);
			}
		}
	}
}
