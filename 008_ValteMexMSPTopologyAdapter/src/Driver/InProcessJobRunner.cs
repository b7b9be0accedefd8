/*
 * Lets the job engine run a job inside the current process by answering its host-service lookups
 * from three factories the caller supplies.
 */
using System;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Streaming;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    class InProcessJobRunner : IJobExecutionHost
    {
        private readonly Func<IJobDescriptionService> _fnDescription;
        private readonly Func<IJobProgressService> _fnProgress;
        private readonly Func<IJobResultStorage> _fnStorage;

        public InProcessJobRunner(Func<IJobDescriptionService> fnDescription, Func<IJobProgressService> fnProgress, Func<IJobResultStorage> fnStorage)
        {
            _fnDescription = fnDescription;
            _fnProgress = fnProgress;
            _fnStorage = fnStorage;
        }

        /// <summary>
        /// Each call invokes the matching factory again, so whether callers share one instance
        /// depends on what the factory returns; any other requested type throws a plain Exception.
        /// </summary>
        public T GetHostService<T>()
        {
            if (typeof(T) == typeof(IJobDescriptionService)) return (T) _fnDescription.Invoke();
            if (typeof(T) == typeof(IJobProgressService)) return (T) _fnProgress.Invoke();
            if (typeof(T) == typeof(IJobResultStorage)) return (T) _fnStorage.Invoke();
            throw new Exception();
        }

        /// <summary>
        /// Termination requests are accepted and ignored.
        /// </summary>
        public void RequestTermination()
        {        
        }
    }
}
