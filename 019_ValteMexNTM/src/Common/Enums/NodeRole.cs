namespace ValteMex.NTM.Common.Enums
{
    /// <summary>
    /// The roles the role configuration file can give a node.
    /// </summary>
    public enum NodeRole
    {
        Core,
        Router,
        Switch,
        ToR,
        Firewall,
        LoadBalancerVA,
        WLC,
        MPLS,
        Printer,
        RTU,
        AccessGateway,
        Cellular,
        VPNGateway,
        Media,
        UPS,
        Storage,
        EnergyWise,
        SAN,
        ADC,
        Server
    }
}
