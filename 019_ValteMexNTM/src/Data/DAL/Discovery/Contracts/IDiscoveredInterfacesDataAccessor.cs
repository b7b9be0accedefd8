/*
 * Reads back every stored discovered interface, each carrying the ID of its node.
 */
using System.Collections.Generic;
using ValteMex.NTM.Data.Models.Discovery;

namespace ValteMex.NTM.Data.DAL.Discovery.Contracts
{
    public interface IDiscoveredInterfacesDataAccessor
    {
        IEnumerable<StoredDiscoveredInterface> GetAllInterfaces();
    }
}
