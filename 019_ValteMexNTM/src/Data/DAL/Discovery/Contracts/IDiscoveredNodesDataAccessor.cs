/*
 * Reads back every discovered node entry kept in the store.
 */
using System.Collections.Generic;
using ValteMex.NTM.Data.Models.Discovery;

namespace ValteMex.NTM.Data.DAL.Discovery.Contracts
{
    public interface IDiscoveredNodesDataAccessor
    {
        IEnumerable<DiscoveredNodeEntry> GetAllNodes();
    }
}
