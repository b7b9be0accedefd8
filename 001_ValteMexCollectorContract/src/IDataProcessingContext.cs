namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Passed to each pipeline stage with the bag being processed.
    /// </summary>
    public interface IDataProcessingContext
    {
        /// <summary>
        /// Gets the state of the process of data preparation. Implements <see cref="IPollInformation"/>
        /// </summary>
        /// <value>The state.</value>
        IPollerJobInfo State { get; }


        /// <summary>
        /// Gets the entity for which the result will be processed.
        /// </summary>
        /// <value>The entity.</value>
        Entity Entity { get; }

        /// <summary>
        /// Gets the context of polling description for entity.
        /// </summary>
        /// <value>The description context.</value>
        DataContext DescriptionContext { get; }

        /// <summary>
        /// Gets the configuration context for the plan. Combines polling and data processing contexts.
        /// </summary>
        DataContext Configuration { get; }

        /// <summary>
        /// Queues results for database commit.
        /// </summary>
        IDBProcessingManager DbProcessingManager { get; }

        /// <summary>
        /// Gets the host container of the environment the data processing runs in.
        /// </summary>
        IHostServiceProvider Host { get; }
    }
}
