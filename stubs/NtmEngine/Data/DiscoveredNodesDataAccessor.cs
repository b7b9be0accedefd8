// Stand-in for the NTM engine's discovered-node accessor, over the SQLite store.
using System;
using System.Collections.Generic;
using System.Linq;
using ValteMex.NTM.Common.Enums;
using ValteMex.NTM.Data.DAL.Discovery.Contracts;
using ValteMex.NTM.Data.Models.Discovery;
using ValteMex.NTM.Data.Storages;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Enums;

namespace ValteMex.NTM.Data.DAL.Discovery
{
    public class DiscoveredNodesDataAccessor : IDiscoveredNodesDataAccessor
    {
        private readonly DefaultStorage _storage;

        public DiscoveredNodesDataAccessor(DefaultStorage storage)
        {
            _storage = storage;
        }

        public IEnumerable<DiscoveredNodeEntry> GetAllNodes()
        {
            var roles = new List<Tuple<int, NodeRole>>();
            using (var command = _storage.CreateCommand("SELECT NodeID, Role FROM DiscoveredNodeRoles"))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    roles.Add(Tuple.Create(Convert.ToInt32(reader[0]), (NodeRole)Convert.ToInt32(reader[1])));
                }
            }

            var nodes = new List<DiscoveredNodeEntry>();
            using (var command = _storage.CreateCommand("SELECT * FROM DiscoveredNodes ORDER BY NodeID"))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    var id = Convert.ToInt32(reader["NodeID"]);
                    nodes.Add(new DiscoveredNodeEntry
                    {
                        NodeID = id,
                        IP = reader["IP"] as string,
                        SnmpVersion = (SNMPVersion)Convert.ToInt32(reader["SnmpVersion"]),
                        SubType = (DiscoveredNodeSubType)Convert.ToInt32(reader["SubType"]),
                        CredentialId = reader["CredentialId"] is DBNull ? (int?)null : Convert.ToInt32(reader["CredentialId"]),
                        HostName = reader["HostName"] as string,
                        DNS = reader["DNS"] as string,
                        SysObjectId = reader["SysObjectId"] as string,
                        Vendor = reader["Vendor"] as string,
                        VendorIcon = reader["VendorIcon"] as string,
                        MachineType = reader["MachineType"] as string,
                        SysDescription = reader["SysDescription"] as string,
                        SysName = reader["SysName"] as string,
                        SysServices = Convert.ToInt32(reader["SysServices"]),
                        Location = reader["Location"] as string,
                        Contact = reader["Contact"] as string,
                        Roles = roles.Where(x => x.Item1 == id).Select(x => x.Item2).ToList(),
                        SerialNumber = reader["SerialNumber"] as string,
                        ServiceTag = reader["ServiceTag"] as string
                    });
                }
            }
            return nodes;
        }

        public void Add(DiscoveredNodeEntry node)
        {
            using (var command = _storage.CreateCommand(
                "INSERT INTO DiscoveredNodes (NodeID, IP, SnmpVersion, SubType, CredentialId, HostName, DNS, SysObjectId, Vendor, VendorIcon, MachineType, SysDescription, SysName, SysServices, Location, Contact, SerialNumber, ServiceTag) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17)",
                node.NodeID, node.IP, (int)node.SnmpVersion, (int)node.SubType, node.CredentialId, node.HostName, node.DNS, node.SysObjectId, node.Vendor, node.VendorIcon,
                node.MachineType, node.SysDescription, node.SysName, node.SysServices, node.Location, node.Contact, node.SerialNumber, node.ServiceTag))
            {
                command.ExecuteNonQuery();
            }

            foreach (var role in node.Roles.Distinct())
            {
                using (var command = _storage.CreateCommand("INSERT INTO DiscoveredNodeRoles (NodeID, Role) VALUES (@p0, @p1)", node.NodeID, (int)role))
                {
                    command.ExecuteNonQuery();
                }
            }
        }
    }
}
