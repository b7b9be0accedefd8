/*
 * Forwards each progress message from the job engine, unchanged, to a callback the caller
 * supplies.
 */
using System;
using ValteMex.JobEngine;

namespace ValteMex.MSP.Topology.Adapter.Driver
{
    /// <summary>
    /// TopologyScanner builds this with its JeLog delegate.
    /// </summary>
    class ProgressService : IJobProgressService
    {
        private readonly Action<string> _fnReport;

        public ProgressService(Action<string> fnReport)
        {
            _fnReport = fnReport;
        }

        public void UpdateProgress(string progress)
        {
            _fnReport.Invoke(progress);
        }
    }
}
