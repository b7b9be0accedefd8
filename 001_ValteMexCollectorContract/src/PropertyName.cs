namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Names of standard properties in PropertyBag.
    /// </summary>
    public static class PropertyName
    {
        /// <summary>
        /// Result data stream
        /// </summary>
        public const string JobResultConcrete = "JobResultConcrete";

        /// <summary>
        /// Raw job result
        /// </summary>
        public const string JobResultPure = "JobResultPure";

        /// <summary>
        /// Compressed job result
        /// </summary>
        public const string JobResultPureCompressed = "JobResultPureCompressed";

        /// <summary>
        ///  Link to the JobEngine where the PollerJob was created.
        /// </summary>
        public const string ScheduledJobID = "ScheduledJobID";

        /// <summary>
        /// Name of the "pollingPlanID" custom key added into job's "keyLabels" to identify collector jobs.
        /// </summary>
        public const string PollingPlanID = "PollingPlanID";

        /// <summary>
        /// Indication that bag was already processed in the identified pipeline stage.
        /// </summary>
        public const string ProcessingHistory = "ProcessingHistory";

        /// <summary>
        /// The polling description identifier.
        /// </summary>
        public const string DescriptionID = "DescriptionID";

        /// <summary>
        /// Array of entity identifiers.
        /// </summary>
        public const string Entities = "Entities";

        /// <summary>
        /// Job key.
        /// </summary>
        public const string JobKey = "JobKey";

        /// <summary>
        /// <see cref="PollerJobState"/>
        /// </summary>
        public const string JobState = "JobState";

        /// <summary>
        /// The execution time of the job (for resubmits reflects the overall job lifetime until the most outer resubmit).
        /// </summary>
        public const string ObservationTime = "ObservationTime";

        /// <summary>
        /// If false, Observation/Execution/Finish timestamps are not set, and meaning of ObservationTime is weakend.
        /// Measuring of job's lifetime and other lifetime based measures should use this flag first.
        /// </summary>
        public const string JobProgress = "JobProgress";

        /// <summary>
        /// UTC timestamp of jobs' arrival to the Poller.
        /// Measuring of job's lifetime and other lifetime based measures should use this flag first.
        /// </summary>
        public const string ArrivedTime = "ArrivedTime";

        /// <summary>
        /// Temporary property indicating whether the job is one-shot or scheduled. One shot jobs are these which are created outside of the scheduler.
        /// Note: This property is TEMPORARY and will be REMOVED as soon as JobEngine database schema will be extended to support the functionality.
        /// </summary>
        public const string IsOneShotJob = "IsOneShotJob";

        /// <summary>
        /// Job's source identification.
        /// </summary>
        public const string Tag = "Tag";

        /// <summary>
        /// Internal flag to propagate possibility of usage of DBmgr to determine result connector
        /// </summary>
        internal const string FromRemoteCollector = "FromRemoteCollector";

        /// <summary>
        /// Name of "IsResultStreamed" key used to know if json value is export from the job stream.
        /// </summary>
        public const string IsResultStreamed = "IsResultStreamed";

        /// <summary>
        /// Key defining stream source identification.
        /// (Used by the JobEngine, the Collector does not care about the value)
        /// </summary>
        public const string StreamKey = "StreamKey";

        /// <summary>
        /// Type of stream data. Determines what type the streamed data is. String as default.
        /// </summary>
        public const string StreamedResultDataType = "StreamedResultDataType";
    }
}
