namespace ValteMex.VIM.DiscoveryPlugin
{
    /// <summary>
    /// Texts of the discovery plug-ins.
    /// </summary>
    internal static class Strings
    {
        /// <summary>
        /// The machine type of a node that is a Hyper-V host.
        /// </summary>
        public static string HyperVMachineType
        {
            get { return "Microsoft Hyper-V Server"; }
        }
    }
}
