using System.Collections.Generic;

namespace ValteMex.Orion.Topology.Common.Interfaces
{
    /// <summary>
    /// Data-access contract that returns topology interface records as one list.
    /// </summary>
    public interface INodeTopologyInterfaceDAL
    {
        IList<INodeTopologyInterface> GetAllTopologyInterfaces();
    }
}
