/*
 * Reads back every topology connection kept in the store as TopologyConnection objects.
 */
using System.Collections.Generic;
using ValteMex.Orion.Topology.Common.Models;

namespace ValteMex.NTM.Data.DAL.Topology.Contracts
{
    public interface IConnectionsDataAccessor
    {
        IEnumerable<TopologyConnection> GetAllTopologyData();
    }
}
