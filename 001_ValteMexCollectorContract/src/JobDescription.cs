using System;
using System.Runtime.Serialization;
using ValteMex.JobEngine.Security;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Job description
    /// </summary>
    [Serializable]
    [DataContract(Name = "JobDescription", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
    public sealed class JobDescription
    {
        /// <summary>
        /// Defaults to 1 when no weight is given.
        /// </summary>
        private float _jobWeight = 1;
        private WorkerType _workerType;

        /// <summary>
        /// Type name
        /// </summary>
        [DataMember(Name = "TypeName", IsRequired = false)]
        public string TypeName { get; set; }

        /// <summary>
        /// Job timeout
        /// </summary>
        [DataMember(Name = "Timeout", IsRequired = false)]
        public TimeSpan Timeout { get; set; }

        /// <summary>
        /// Job configuration
        /// </summary>
        [DataMember(Name = "JobDetailConfiguration", IsRequired = false)]
        public string JobDetailConfiguration { get; set; }


        /// <summary>
        /// Indicates whether will be loaded assemblies using share principal
        /// </summary>
        [DataMember(Name = "RunAs", IsRequired = false)]
        public bool RunAs { get; set; }

        /// <summary>
        /// Indicates whether the job will run local within the tier
        /// </summary>
        [DataMember(Name = "RunAtLocal", IsRequired = false)]
        public bool RunAtLocal { get; set; }

        /// <summary>
        /// Time to live of the job result after the job is complete
        /// </summary>
        [DataMember(Name = "RessultTTL", IsRequired = false)]
        public TimeSpan ResultTTL { get; set; }

        /// <summary>
        /// Priority of the job.
        /// </summary>
        [DataMember(Name = "Priority", IsRequired = false)]
        public JobPriority Priority { get; set; }

        /// <summary>
        /// Old address of the target host this job will be running at.
        /// If <see cref="JobDescription.TargetNode"/> is specified, this property is ignored.
        /// </summary>
        [DataMember(Name = "OldTargetNode", IsRequired = false)]
        public HostAddress OldTargetNode { get; set; }

        /// <summary>
        ///  Address of the target host this job will be running at.
        /// </summary>
        [DataMember(Name = "TargetNode")]
        public HostAddress TargetNode { get; set; }

        /// <summary>
        /// The id of legacy engine for polling. This poller job will be send to the specified legacy engine if it is not null.
        /// </summary>
        [DataMember(Name = "LegacyEngine")]
        public string LegacyEngine { get; set; }

        /// <summary>
        /// Namespace under which this job will run
        /// </summary>
        [DataMember(Name = "JobNamespace", IsRequired = false)]
        public string JobNamespace { get; set; }

        /// <summary>
        /// Credential under which this job will run
        /// </summary>
        [DataMember(Name = "JobCredential", IsRequired = false)]
        public string JobCredential { get; set; }

        /// <summary>
        /// Credential under which this job will run
        /// </summary>
        [DataMember(Name = "Credential", IsRequired = false)]
        public CredentialBase Credential { get; set; }

        /// <summary>
        /// Throttle group for jobs. Jobs using same throttle group will receive needed jobs using fairness and load balancing (Total - Jobweigth).
        /// </summary>
        [DataMember(Name = "ThrottleGroup", IsRequired = false)]
        public string ThrottleGroup { get; set; }

        /// <summary>
        /// The weight of this job. Job with higher weight us be given more resources to run.
        /// </summary>
        [DataMember(Name = "JobWeight", IsRequired = false)]
        public float JobWeight
        {
            get { return _jobWeight; }
            set { _jobWeight = value; }
        }

        /// <summary>
        /// If true, the job will be executed by 64bit executable (64bit OS only).
        /// </summary>
        [DataMember(Name = "Use64bit", IsRequired = false, EmitDefaultValue = true)]
        public bool Use64Bit { get; set; }

        /// <summary>
        /// Tells JobEngine what binary to use (it plays specifically with 64bit and .net configuration).
        /// </summary>
        [DataMember(Name = "WorkerType", IsRequired = false)]
        public WorkerType WorkerType
        {
            get { return _workerType; }
            set { _workerType = value; }
        }

        /// <summary>
        /// If not null, this specific command line will be used, otherwise the default for the type will be used.
        /// </summary>
        [DataMember(Name = "CustomWorkerCommandLine", IsRequired = false)]
        public string CustomWorkerCommandLine { get; set; }

        /// <summary>
        /// If not null, these specific args will be used, otherwise the default for the type will be used.
        /// </summary>
        [DataMember(Name = "CustomWorkerCommandArgs", IsRequired = false)]
        public string CustomWorkerCommandArgs { get; set; }

        internal JobDescription Clone()
        {
            // Shallow copy: TargetNode, OldTargetNode and Credential are shared with the original.
            return (JobDescription)this.MemberwiseClone();
        }
    }
}
