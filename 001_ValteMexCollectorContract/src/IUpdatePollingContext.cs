namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Update polling context
    /// </summary>
    public interface IUpdatePollingContext
    {
        /// <summary>
        /// Description of entity polling.
        /// </summary>
        PollingDescription Description { get; }

        /// <summary>
        /// The entities with updating configuration.
        /// </summary>
        Entity[] Entities { get; }

        /// <summary>
        /// Entity updating context.
        /// </summary>
        DataContext Context { get; }

        /// <summary>
        /// Gets the host container of the environment the data processing runs in.
        /// </summary>
        IHostServiceProvider Host { get; }
    }
}
