namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// Defines a post-processing step executed on full Polling Result that could not be possibly
    /// done by IVimVmwarePollingExtension.
    /// </summary>
    public interface IVimVmwareResultProcessor : IVimVmwareModuleExtension
    {
        /// <summary>
        /// Runs after polling on the whole result, so it can work across data from several
        /// extensions.
        /// </summary>
        void ProcessPollingResult(VmwareJobResultContext vimJobResultContext, VmwarePollingExtensionResult result);
    }
}
