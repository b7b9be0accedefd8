namespace ValteMex.VIM.Common.Models
{
    /// <summary>
    /// Kind of virtualization endpoint. The VMware utilities name the members VCenter/Esx and the
    /// discovery plug-in VirtualCenter/Esxi; both names of a kind carry the same value.
    /// </summary>
    public enum InfrastructureType
    {
        Unknown = 0,
        VCenter = 1,
        VirtualCenter = VCenter,
        Esx = 2,
        Esxi = Esx
    }
}
