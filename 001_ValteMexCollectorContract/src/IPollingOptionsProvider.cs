using System;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Defines common behavior for polling options provider.
    /// </summary>
    public interface IPollingOptionsProvider
    {
        /// <summary>
        /// Gets the polling options.
        /// </summary>
        /// <returns><see cref="PollingOptions"/></returns>
        PollingOptions GetPollingOptions();
    }

    /// <summary>
    /// Polling options.
    /// </summary>
    [Flags]
    public enum PollingOptions
    {
        /// <summary>
        /// No option.
        /// </summary>
        None = 0,

        /// <summary>
        /// Polling on external entities is allowed.
        /// </summary>
        AllowExternalPolling = 1,

        /// <summary>
        /// Processing on external entities is allowed.
        /// </summary>
        AllowExternalEntityResultProcessing = 2
    }
}
