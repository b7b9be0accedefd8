namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Status of the hosted service.
    /// </summary>
    public enum ServiceStatus
    {
        /// <summary>
        /// The status is unknown, the service has been just created.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// The service has been successfully started.
        /// </summary>
        Running,

        /// <summary>
        /// The service has been successfully stopped.
        /// </summary>
        Stopped,

        /// <summary>
        /// The service has failed.
        /// </summary>
        Failed
    }
}
