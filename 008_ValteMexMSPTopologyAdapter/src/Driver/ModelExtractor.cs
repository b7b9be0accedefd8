/*
 * Reads a finished scan's SQL CE database file and converts its nodes, interfaces and connections
 * into a TopologyResult through the Export extensions.
 */
using System.Linq;
using ValteMex.MSP.Topology.Adapter.Utility;
using ValteMex.MSP.Topology.Models.Models;
using ValteMex.NTM.Data;
using ValteMex.NTM.Data.DAL.Discovery.Contracts;
using ValteMex.NTM.Data.DAL.Topology.Contracts;
using ValteMex.NTM.Data.Storages;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    class ModelExtractor
    {
        public static TopologyResult Export(string path)
        {
            // The connection provider is disposed when the method returns, so every read must be
            // finished before then.
            using (var cp = new SqlCeConnectionProvider(path, null, () => ""))
            {
                var daf = new DirectDataAccessorsFactory();
                daf.Initialize(new DefaultStorage(cp));

                var nod = daf.GetDataAccessor<IDiscoveredNodesDataAccessor>();
                var ifc = daf.GetDataAccessor<IDiscoveredInterfacesDataAccessor>();
                var con = daf.GetDataAccessor<IConnectionsDataAccessor>();

                // ToList forces each query to run here; lazy Select sequences would otherwise be
                // enumerated after the connection was disposed.
                return new TopologyResult
                {
                    Nodes = nod.GetAllNodes().Select(x => x.Export()).ToList(), 
                    Interfaces = ifc.GetAllInterfaces().Select(x => x.Export()).ToList(), 
                    Connections = con.GetAllTopologyData().Select(x => x.Export()).ToList()
                };
            }
        }
    }
}
