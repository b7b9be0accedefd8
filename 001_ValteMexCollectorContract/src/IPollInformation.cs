namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Provides detailed information about the polling preparation/cycle state.
    /// </summary>
    public interface IPollInformation
    {
        /// <summary>
        /// Determines whether poll is an ad-hoc poll now.
        /// </summary>
        bool IsPollNow { get; }

        /// <summary>
        /// Determines whether rediscovery is an ad-hoc rediscovery now.
        /// </summary>
        bool IsRediscoverNow { get; }

    }
}
