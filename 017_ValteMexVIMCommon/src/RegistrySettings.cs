namespace ValteMex.VIM.Common
{
    /// <summary>
    /// Settings of this poller's installation.
    /// </summary>
    public static class RegistrySettings
    {
        /// <summary>
        /// This installation is the main poller; no additional-poller role is installed here.
        /// </summary>
        public static bool IsAdditionalPoller()
        {
            return false;
        }
    }
}
