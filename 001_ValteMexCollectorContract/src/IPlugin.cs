namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// <inheritdoc cref="ICollectorExtension" />
    /// </summary>
    public interface IPlugin
    {
        /// <summary>
        /// <inheritdoc cref="ICollectorExtension.Initialize(ICollectorApp)" />
        /// </summary>
        void Initialize(ICollectorApp collector);
    }
}
