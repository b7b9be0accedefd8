// Stand-in for the NTM engine's data accessor factory: hands out the accessors of the SQLite store.
using System;
using ValteMex.NTM.Data.DAL.Discovery;
using ValteMex.NTM.Data.DAL.Discovery.Contracts;
using ValteMex.NTM.Data.DAL.Topology;
using ValteMex.NTM.Data.DAL.Topology.Contracts;
using ValteMex.NTM.Data.Storages;

namespace ValteMex.NTM.Data
{
    public class DirectDataAccessorsFactory
    {
        private DefaultStorage _storage;

        public void Initialize(DefaultStorage storage)
        {
            _storage = storage;
        }

        public T GetDataAccessor<T>()
        {
            if (typeof(T) == typeof(IDiscoveredNodesDataAccessor)) return (T)(object)new DiscoveredNodesDataAccessor(_storage);
            if (typeof(T) == typeof(IDiscoveredInterfacesDataAccessor)) return (T)(object)new DiscoveredInterfacesDataAccessor(_storage);
            if (typeof(T) == typeof(IConnectionsDataAccessor)) return (T)(object)new ConnectionsDataAccessor(_storage);
            throw new NotSupportedException("No data accessor for " + typeof(T));
        }
    }
}
