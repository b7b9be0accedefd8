using System;    
    
namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Interface that provides state of the scheduled job.
    /// </summary>
    public interface IPollerJobInfo
    {
        /// <summary>
        /// Job identification
        /// </summary>
        string JobKey { get; }

        /// <summary>
        /// Gets a value indicating whether the job is in progress, that is - the poller is executing the network preparation stage.
        /// </summary>
        /// <value><c>true</c> if the job is in progress; otherwise, <c>false</c>.</value>
        bool IsProgress { get; }

        /// <summary>
        /// Gets the preparation description identifier.
        /// </summary>
        string DescriptionID { get; }
        
        /// <summary>
        /// Gets the list of entities evaluted as part of the work description execution. 
        /// NOTE: This is either complete list of entities (for the poll type operations), or the list of entities affected by the entity discovery for the child discovery.
        /// </summary>
        string[] Entities { get; }

        /// <summary>
        /// The time when the job code is executed (it can be much later then the job creation time, e.g. for jobs waiting for license).
        /// </summary>
        DateTime ObservationTime { get; }

        /// <summary>
        /// State of the job.
        /// </summary>
        PollerJobState JobState { get; }

        /// <summary>
        /// Returns True if the job was executed as a stream job, and its results were consumed by the poller.
        /// </summary>
        bool IsResultStreamed { get; }
    }
}
