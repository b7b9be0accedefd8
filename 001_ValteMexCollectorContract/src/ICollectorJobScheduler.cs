namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Job scheduler for Collector. Gives an extension an access to the parent job scheduler
    /// </summary>
    public interface ICollectorJobScheduler
    {
        /// <summary>
        /// Creates the job.
        /// </summary>
        /// <param name="jobKey">The job key.</param>
        /// <param name="job">The job.</param>
        void CreateJob(string jobKey, PollerJob job);

        /// <summary>
        /// Removes the job associated with jobKey. Also tries to cancel the job if it is running
        /// </summary>
        /// <param name="jobKey">The job key.</param>
        /// <returns>True if job was removed. False otherwise.</returns>
        bool RemoveJob(string jobKey);
    }
}
