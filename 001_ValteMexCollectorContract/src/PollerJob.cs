using System;
using System.Runtime.Serialization;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// JobDescription of a poller job
    /// </summary>
    [Serializable]
    [DataContract(Name = "PollerJob", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
    public class PollerJob
    {
        private TimeSpan _frequency;
        private DateTime _runAtTime;
        private string _cronExpression;
        private JobDescription _job;
        private string _context;
        private string _pollingPlanType;
        private bool _executeImmediately;
        private bool _runOnce;
        private bool _isOneShot;
        /// <summary>
        /// Defaults to TimeSpan.MinValue unless set by a frequency constructor or the property.
        /// </summary>
        private TimeSpan _initialWait = TimeSpan.MinValue;
        /// <summary>
        /// Simultaneous runs are allowed unless turned off.
        /// </summary>
        private bool _supportSimultaneousRun = true;

        /// <summary>
        /// Creates an instance of <see cref="PollerJob"/>.
        /// </summary>
        public PollerJob()
        {
        }

        /// <summary>
        /// Creates an instance of <see cref="PollerJob"/> with specific job description, frequency, initial wait time, context and execute immediately flag
        /// </summary>
        /// <param name="jobDescription">Job description</param>
        /// <param name="frequency">Frequency this job will be scheduled</param>
        /// <param name="initialWait">Time to wait before first execution of this job</param>
        /// <param name="context">Context that will be used for plugin execution (PollingItemID)</param>
        /// <param name="executeImmediately">If true this job will be executed immediately after it is submitted</param>
        public PollerJob(JobDescription jobDescription, TimeSpan frequency, TimeSpan initialWait, string context, bool executeImmediately)
        {

            if (jobDescription == null)
            {
                throw new ArgumentNullException("jobDescription");
            }

            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            _frequency = frequency;
            // DateTime.MinValue marks no fixed run time.
            _runAtTime = DateTime.MinValue;
            _context = context;
            _initialWait = initialWait;
            _job = jobDescription;
            _executeImmediately = executeImmediately;
        }

        /// <summary>
        /// Creates an instance of <see cref="PollerJob"/> with specific job description, CRON expression and context
        /// </summary>
        /// <param name="jobDescription">Job description</param>
        /// <param name="cronExpression">CRON expression defining the schedule</param>
        /// <param name="context">Context that will be used for plugin execution (PollingItemID)</param>
        public PollerJob(JobDescription jobDescription, string cronExpression, string context)
        {
            if (jobDescription == null)
            {
                throw new ArgumentNullException("jobDescription");
            }

            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            _job = jobDescription;
            // Frequency stays zero and InitialWait stays MinValue for CRON jobs.
            _cronExpression = cronExpression;
            _runAtTime = DateTime.MinValue;
            _context = context;
            _job = jobDescription;
        }

        /// <summary>
        /// Creates an instance of <see cref="PollerJob"/> with specific job description, frequency, initial wait time and context
        /// </summary>
        /// <param name="jobDescription">Job description</param>
        /// <param name="frequency">Frequency this job will be scheduled</param>
        /// <param name="initialWait">Time to wait before first execution of this job</param>
        /// <param name="context">Context that will be used for plugin execution (PollingItemID)</param>
        public PollerJob(JobDescription jobDescription, TimeSpan frequency, TimeSpan initialWait, string context)
        {
            if (jobDescription == null)
            {
                throw new ArgumentNullException("jobDescription");
            }

            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            _job = jobDescription;
            _frequency = frequency;
            _runAtTime = DateTime.MinValue;
            _context = context;
            _initialWait = initialWait;
            _job = jobDescription;
        }

        /// <summary>
        /// Creates an instance of <see cref="PollerJob"/> with specific job description and run at time
        /// </summary>
        /// <param name="jobDescription">Job description</param>
        /// <param name="runAtTime">Run the job at specific time</param>
        /// <param name="context">Context that will be used for plugin execution (PollingItemID)</param>
        public PollerJob(JobDescription jobDescription, DateTime runAtTime, string context)
        {
            if (jobDescription == null)
            {
                throw new ArgumentNullException("jobDescription");
            }

            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            _job = jobDescription;
            // A zero frequency is set explicitly for a single time-based run; InitialWait keeps
            // its MinValue default.
            _frequency = TimeSpan.Zero;
            _runAtTime = runAtTime;
            _context = context;
        }

        /// <summary>
        /// JobDescription of the target job. 
        /// </summary>
        [DataMember(Name = "JobDescription")]
        public JobDescription JobDescription
        {
            get { return _job; }
            set { _job = value; }
        }

        /// <summary>
        /// Frequency with which the plugin will be rescheduled after it successfully completes. A value of zero for the frequency (the default) means that 
        /// the plugin (with same polling item ID) will not be scheduled again until the previous one completes.
        /// </summary>
        [DataMember(Name = "Frequency")]
        public TimeSpan Frequency
        {
            get { return _frequency; }
            set { _frequency = value; }
        }

        /// <summary>
        /// Time to run the plugin at for the first scheduled execution.
        /// No effect for frequency based jobs, that can use <see cref="PollerJob.InitialWait"/> instead
        /// </summary>
        [DataMember(Name = "RunAtTime", IsRequired = false)]
        public DateTime RunAtTime
        {
            get { return _runAtTime; }
            set { _runAtTime = value; }
        }

        internal bool IsOneShot
        {
            get { return _isOneShot; }
            set { _isOneShot = value; }
        }

        internal bool UpdateJobOnly
        {
            get; set;
        }

        /// <summary>
        /// Wait before executing this job for the first time.
        /// </summary>
        [DataMember(Name = "FUIW", IsRequired = false, EmitDefaultValue = true)]
        public bool ForceUseInitialWait { get; set; }

        /// <summary>
        /// Wait before executing this job for the first time
        /// </summary>
        [DataMember(Name = "InitialWait", IsRequired = false)]
        public TimeSpan InitialWait
        {
            get { return _initialWait; }
            set { _initialWait = value; }
        }

        /// <summary>
        /// Payload context PollingItemID of the plugin which will be scheduled (e.g. "111,222,333")
        /// </summary>
        [DataMember(Name = "Context")]
        public string Context
        {
            get { return _context; }
            set { _context = value; }
        }

        /// <summary>
        /// Polling plan type: possible values: "NODE", "INTERFACE", "VOLUME", "APPLICATION", "TOPOLOGY", at SAM1438
        /// </summary>
        [DataMember(Name = "PollingPlanType")]
        public string PollingPlanType
        {
            get { return _pollingPlanType; }
            set { _pollingPlanType = value; }
        }

        /// <summary>
        /// Shedule polling plan immediately after it is committed true/false
        /// </summary>
        [DataMember(Name = "ExecuteImmediately")]
        public bool ExecuteImmediately
        {
            get { return _executeImmediately; }
            set { _executeImmediately = value; }
        }

        /// <summary>
        /// CRON expression for defining the schedule
        /// </summary>
        [DataMember(Name = "CronExpression")]
        public string CronExpression
        {
            get { return _cronExpression; }
            set { _cronExpression = value; }
        }

        /// <summary>
        /// Whether the job should be executed only once
        /// </summary>
        [DataMember(Name = "RunOnce")]
        public bool RunOnce
        {
            get { return _runOnce; }
            set { _runOnce = value; }
        }

        /// <summary>
        /// Whether entire execution of the plugin will have debug logging switched on. If debug logging for the plugin is configured off, no debug logging will happen.
        /// </summary>
        [DataMember(Name = "IsCustomDebugLogEnabled", IsRequired = false)]
        public bool IsCustomDebugLogEnabled { get; set; }

        /// <summary>
        /// Date - time when the job is supposed to begin, interpreted as UTC converted to job engine program server time zone
        /// </summary>
        [DataMember(Name = "Start", IsRequired = false)]
        public DateTime Start { get; set; }


        /// <summary>
        /// Date - time when the job is supposed to end.
        /// </summary>
        [DataMember(Name = "End", IsRequired = false)]
        public DateTime End { get; set; }

        /// <summary>
        /// Gets or sets the timezone of the job
        /// </summary>
        public TimeZoneInfo TimeZoneInfo { get; set; }

        /// <summary>
        /// Job type
        /// </summary>
        public PollerJobType JobType { get; set; }

        /// <summary>
        /// Indicates whether the job supports more than one instance at one time. If reschedule is tried on running instances, the time when the previous ended is awaited.
        /// </summary>
        public bool SupportSimultaneousRun
        {
            get { return _supportSimultaneousRun; }
            set { _supportSimultaneousRun = value; }
        }


        /// <summary>
        /// Allow job to use agent when polling node belongs to agent.
        /// </summary>
        [DataMember(Name = "SupportsAgent", IsRequired = false)]
        public bool SupportsAgent { get; set; }


        /// <summary>
        /// The id of the agent that this poller should be sent to for this poller job. This poller job will be send to the specified agent if it is not null.
        /// </summary>
        [DataMember(Name = "AgentAddress", IsRequired = false)]
        internal string AgentAddress { get; set; }


        /// <summary>
        /// Generate a failed result for this poller job after the specified amount of time if no progress or results are received for the job from the plugin.
        /// Result should be generated using values specified in PollingPlanContract.MissingResultFailedStatusValue  and PollingPlanContract.MissingResultFailedMessage.
        /// </summary>
        [DataMember(Name = "GenerateFailedResultForMissingResults", IsRequired = false)]
        public bool GenerateFailedResultForMissingResults { get; set; }


        /// <summary>
        /// A custom value for the amount of time to wait for progress or results from the plugin before generating a failed result. 
        /// If this value is zero the system default value will be used.
        /// if this value is zero or negative and <see cref="PollerJob.GenerateFailedResultForMissingResults"/> is set to false the system will log the job as progress is not received anymore.
        /// </summary>
        [DataMember(Name = "CustomMaxWaitBeforeMissingResultsNotification", IsRequired = false)]
        public TimeSpan CustomMaxWaitBeforeMissingResultsNotification { get; set; }

        internal bool IsRemote
        {
            get
            {
                // A job counts as remote when it has an agent address or a legacy engine.
                return !string.IsNullOrEmpty(AgentAddress) || !string.IsNullOrEmpty(JobDescription?.LegacyEngine);
            }
        }

        internal string RemoteId
        {
            get
            {
                // With both set the ID is "engine:agent"; otherwise whichever is present, or null.
                if (!string.IsNullOrEmpty(JobDescription?.LegacyEngine) && !string.IsNullOrEmpty(AgentAddress))
                {
                    return string.Format($"{JobDescription.LegacyEngine}:{AgentAddress}");
                }
                if (!string.IsNullOrEmpty(JobDescription?.LegacyEngine))
                {
                    return JobDescription.LegacyEngine;
                }
                return AgentAddress;
            }
        }

        internal PollerJob Clone()
        {
            // Shallow copy of the job; the description is copied separately so edits to it don't
            // reach the original.
            var clonedJob = (PollerJob)this.MemberwiseClone();
            clonedJob.JobDescription = JobDescription?.Clone();
            return clonedJob;
        }
    }
}
