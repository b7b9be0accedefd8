using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Context for Entity sync method. 
    /// </summary>
    public interface ISyncEntityContext
    {
        /// <summary>
        /// Reason for synchronization call.
        /// </summary>
        /// <seealso cref="IEntityCreator.SyncEntity(Entity, ISyncEntityContext)"/>
        SyncReason Reason { get; }

        /// <summary>
        /// Collection of entity proeprties, that were changed in previous processing stages.
        /// </summary>
        IDictionary<string, EntityProperty> ChangedProperties { get; }

        /// <summary>
        /// Gets the host container of the environment the data processing runs in.
        /// </summary>
        /// <seealso cref="Collector.Contract.IDataProcessingContext"/>
        IHostServiceProvider Host { get; }
    }
}
