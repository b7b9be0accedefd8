// Stand-in for the NTM engine's discovered-interface accessor, over the SQLite store.
using System;
using System.Collections.Generic;
using ValteMex.NTM.Data.DAL.Discovery.Contracts;
using ValteMex.NTM.Data.Models.Discovery;
using ValteMex.NTM.Data.Storages;

namespace ValteMex.NTM.Data.DAL.Discovery
{
    public class DiscoveredInterfacesDataAccessor : IDiscoveredInterfacesDataAccessor
    {
        private readonly DefaultStorage _storage;

        public DiscoveredInterfacesDataAccessor(DefaultStorage storage)
        {
            _storage = storage;
        }

        public IEnumerable<StoredDiscoveredInterface> GetAllInterfaces()
        {
            var interfaces = new List<StoredDiscoveredInterface>();
            using (var command = _storage.CreateCommand("SELECT * FROM DiscoveredInterfaces ORDER BY DiscoveredInterfaceId"))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    interfaces.Add(new StoredDiscoveredInterface
                    {
                        DiscoveredNodeId = Convert.ToInt32(reader["DiscoveredNodeId"]),
                        DiscoveredInterfaceId = Convert.ToInt32(reader["DiscoveredInterfaceId"]),
                        InterfaceIndex = Convert.ToInt32(reader["InterfaceIndex"]),
                        InterfaceName = reader["InterfaceName"] as string,
                        InterfaceType = Convert.ToInt32(reader["InterfaceType"]),
                        InterfaceSubType = Convert.ToInt32(reader["InterfaceSubType"]),
                        InterfaceTypeName = reader["InterfaceTypeName"] as string,
                        InterfaceTypeDescription = reader["InterfaceTypeDescription"] as string,
                        OperStatus = Convert.ToInt32(reader["OperStatus"]),
                        AdminStatus = Convert.ToInt32(reader["AdminStatus"]),
                        PhysicalAddress = reader["PhysicalAddress"] as string,
                        IfName = reader["IfName"] as string,
                        InterfaceAlias = reader["InterfaceAlias"] as string,
                        InterfaceSpeed = Convert.ToDecimal(reader["InterfaceSpeed"]),
                        InterfaceHighSpeed = Convert.ToDecimal(reader["InterfaceHighSpeed"])
                    });
                }
            }
            return interfaces;
        }

        public void Add(StoredDiscoveredInterface iface)
        {
            using (var command = _storage.CreateCommand(
                "INSERT INTO DiscoveredInterfaces (DiscoveredInterfaceId, DiscoveredNodeId, InterfaceIndex, InterfaceName, InterfaceType, InterfaceSubType, InterfaceTypeName, InterfaceTypeDescription, OperStatus, AdminStatus, PhysicalAddress, IfName, InterfaceAlias, InterfaceSpeed, InterfaceHighSpeed) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                iface.DiscoveredInterfaceId, iface.DiscoveredNodeId, iface.InterfaceIndex, iface.InterfaceName, iface.InterfaceType, iface.InterfaceSubType, iface.InterfaceTypeName,
                iface.InterfaceTypeDescription, iface.OperStatus, iface.AdminStatus, iface.PhysicalAddress, iface.IfName, iface.InterfaceAlias, iface.InterfaceSpeed, iface.InterfaceHighSpeed))
            {
                command.ExecuteNonQuery();
            }
        }
    }
}
