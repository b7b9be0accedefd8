namespace ValteMex.Orion.Topology.Common.Interfaces
{
    /// <summary>
    /// Describes one network interface of a node by its node and interface IDs, index, names and
    /// physical address.
    /// </summary>
    public interface INodeTopologyInterface
    {
        int NodeID { get; set; }

        int InterfaceID { get; set; }

        int InterfaceIndex { get; set; }

        string InterfaceName { get; set; }

        string IfName { get; set; }

        string PhysicalAddress { get; set; }
    }
}
