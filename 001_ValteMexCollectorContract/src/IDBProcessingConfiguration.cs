namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Default DB processing configuration.
    /// </summary>
    public interface IDBProcessingConfiguration
    {
        /// <summary>
        /// Gets the maximum of items in one batch when violation batch processing.
        /// </summary>
        /// <value>The batch count limit.</value>
        uint BatchCountLimit { get; }

        /// <summary>
        /// Gets the batch expiration which enforced processing of events in batch even the bach size is lower then the prescribed limit.
        /// </summary>
        /// <value>The batch expiration milliseconds.</value>
        uint BatchExpirationMilliseconds { get; }
    }
}
