/*
 * Contract for running a topology job and returning its result.
 */
using ValteMex.MSP.Topology.Models.Models;

namespace ValteMex.MSP.Topology.Adapter
{
    public interface ITopologyScanner
    {
        TopologyResult Execute(TopologyJob config);
    }
}
