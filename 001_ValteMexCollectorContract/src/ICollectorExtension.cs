namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents extension to the collector utilizing hit (<see cref="ICollectorApp"/>) construction.
    /// </summary>
    public interface ICollectorExtension
    {
        /// <summary>
        /// Called once with the host so the extension can hook its events and services.
        /// </summary>
        void Initialize(ICollectorApp collector);
    }
}
