using System;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// This is main interface (called be the internal mechanism) that accepts PropertyBag with acquired results.
    /// The results is queued up and when required (or when <see cref="ItemCommittedArgs.BatchSize"/> limit is violated) it is pushed to database. 
    /// </summary>
    public interface IDBProcessingManager
    {
        /// <summary>
        /// Creates the property bag.
        /// </summary>
        /// <returns>New bag that contains the database processing context</returns>
        PropertyBag CreatePropertyBag();

        /// <summary>
        /// Enqueues the specified result for the database processing.
        /// </summary>
        /// <remarks>Use this method if the property bag is not shared. In this case the instanceID is equal to 0.</remarks>
        /// <param name="dbBag">Result property bag</param>
        void ProcessData(PropertyBag dbBag);

        /// <summary>
        /// Enqueues the specified result for the database processing.
        /// </summary>
        /// <param name="customCollectionKey">Correspond to ProcessingPlan ClassName.InstanceId</param>
        /// <exception cref="ValteMex.Collector.Contract.MissingDataContextException">
        /// Data context was not stored in the bag while multiple-sharing of the collection bag
        /// (owned by multiple <see cref="T:ValteMex.Collector.Contract.PollingPlan" />).
        /// Please refer to <see cref="M:ValteMex.Collector.Contract.IDBProcessingManager.CreatePropertyBag" />;
        /// this method is deprecated, but it helps to bound the bag to the processing plan.
        /// </exception>
        void ProcessData(PropertyBag dbBag, object customCollectionKey);

        /// <summary>
        /// Indicates posibility of database processing in current mode
        /// </summary>        
        bool HasDatabaseAccess { get; }

        /// <summary>
        /// Allows others to process data to be committed. 
        /// </summary>
        event EventHandler<ItemCommittedArgs> ItemCommitted;
    }
}
