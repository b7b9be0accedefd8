namespace ValteMex.Orion.Topology.Common.Models
{
    /// <summary>
    /// Zero is Unknown, the default for an unset value.
    /// </summary>
    public enum TopologyDataConnectionType
    {
        Unknown = 0,
        Direct = 1,
        Indirect = 2,
        Vlan = 3,
        Cdp = 4,
        Lldp = 5
    }
}
