// Stand-in for the NTM engine's topology connection accessor, over the SQLite store.
using System;
using System.Collections.Generic;
using ValteMex.NTM.Data.DAL.Topology.Contracts;
using ValteMex.NTM.Data.Storages;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Topology.Common.Models;

namespace ValteMex.NTM.Data.DAL.Topology
{
    public class ConnectionsDataAccessor : IConnectionsDataAccessor
    {
        private readonly DefaultStorage _storage;

        public ConnectionsDataAccessor(DefaultStorage storage)
        {
            _storage = storage;
        }

        public IEnumerable<TopologyConnection> GetAllTopologyData()
        {
            var connections = new List<TopologyConnection>();
            using (var command = _storage.CreateCommand("SELECT * FROM TopologyData ORDER BY Id"))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    connections.Add(new TopologyConnection
                    {
                        Id = Convert.ToInt32(reader["Id"]),
                        ConnectionType = Convert.ToInt32(reader["ConnectionType"]),
                        DataSourceNodeID = Convert.ToInt32(reader["DataSourceNodeID"]),
                        SourceNodeID = Convert.ToInt32(reader["SourceNodeID"]),
                        SourceInterfaceID = reader["SourceInterfaceID"] is DBNull ? (int?)null : Convert.ToInt32(reader["SourceInterfaceID"]),
                        MappedNodeID = Convert.ToInt32(reader["MappedNodeID"]),
                        MappedInterfaceID = reader["MappedInterfaceID"] is DBNull ? (int?)null : Convert.ToInt32(reader["MappedInterfaceID"]),
                        MappedMacAddress = reader["MappedMacAddress"] as string,
                        PortId = Convert.ToInt32(reader["PortId"]),
                        EtherchannelId = Convert.ToInt32(reader["EtherchannelId"]),
                        LayerType = reader["LayerType"] as string,
                        BaseSubnet = reader["BaseSubnetIP"] is string ip ? new Subnet(ip, reader["BaseSubnetMask"] as string) : null
                    });
                }
            }
            return connections;
        }

        public void Add(TopologyConnection connection)
        {
            using (var command = _storage.CreateCommand(
                "INSERT INTO TopologyData (Id, ConnectionType, DataSourceNodeID, SourceNodeID, SourceInterfaceID, MappedNodeID, MappedInterfaceID, MappedMacAddress, PortId, EtherchannelId, LayerType, BaseSubnetIP, BaseSubnetMask) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                connection.Id, connection.ConnectionType, connection.DataSourceNodeID, connection.SourceNodeID, connection.SourceInterfaceID, connection.MappedNodeID,
                connection.MappedInterfaceID, connection.MappedMacAddress, connection.PortId, connection.EtherchannelId, connection.LayerType,
                connection.BaseSubnet?.SubnetIP, connection.BaseSubnet?.SubnetMask))
            {
                command.ExecuteNonQuery();
            }
        }
    }
}
