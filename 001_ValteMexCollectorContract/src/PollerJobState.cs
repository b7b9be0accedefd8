using System;
using System.Runtime.Serialization;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Type of the worker.
    /// </summary>
    [Serializable]
    [DataContract(Name = "WorkerType", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
    public enum WorkerType
    {
        /// <summary>
        /// Serialized by name under the Poller contract namespace; renaming a member breaks wire
        /// compatibility.
        /// </summary>
        [EnumMember]
        Native,
        [EnumMember]
        Custom
    }

    /// <summary>
    /// State of the job
    /// </summary>
    public enum PollerJobState
    {
        /// <summary>
        /// The execution has failed
        /// </summary>
        Failed = 5,

        /// <summary>
        /// The execution has been canceled by user or system
        /// </summary>
        Canceled = 4,

        /// <summary>
        /// The execution has been successfully finished
        /// </summary>
        Finished = 6,
    }

    /// <summary>
    /// Set of flags describing the job type.
    /// </summary>
    [Flags]
    public enum PollerJobType
    {
        /// <summary>
        /// Flags, so a job may combine Poll, Rediscovery and Statistics.
        /// </summary>
        Unknown = 0,
        Poll = 1,
        Rediscovery = 2,
        Statistics = 4
    }
}
