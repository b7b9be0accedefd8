/*
 * Publishes Hyper-V WMI poll timings to Windows performance counters, with a shared instance
 * exposed through the static Instance property. Setup builds two counter sets from the same three
 * definitions. One is an aggregate set shared across processes, and the other is a per-process set
 * whose instance name carries the current process id. Both sets are disabled together when the
 * configuration check reports counters as disabled, and each recorded duration updates them
 * identically.
 */
using System;
using System.Diagnostics;
using ValteMex.Common.Diagnostics;

namespace ValteMex.VIM.Pollers
{
    internal sealed class PollerPerformanceCounters
    {
        private const string PerfCounterCategoryPerInstance = "ValteMex: PollerVIM Benchmarks";
        private const string PerfCounterCategoryAggregate = "ValteMex: PollerVIM Benchmarks Aggregate";

        private const string CounterAvgWmiHyperVPollerDuration       = "AvgWmiHyperVPollerDuration";        
        private const string CounterAvgWmiHyperVPollerDurationBase   = "AvgWmiHyperVPollerDurationBase";
        private const string CounterAvgWmiHyperVPollerIterator       = "AvgWmiHyperVPollerIterator";
        
        private PerformanceCountersMultiProcess Aggregate { get; set; }
        private PerformanceCounters Counters { get; set; }
        
        private static readonly PollerPerformanceCounters instance = new PollerPerformanceCounters();
        public static PollerPerformanceCounters Instance { get { return instance; } }

        public PollerPerformanceCounters()
        {
            SetupCounters();
        }

        private CounterCreationDataCollection CreateCounterCollection()
        {
            // An AverageTimer32 counter reads as its tick total divided by its AverageBase count.
            // The base must therefore follow it directly in the collection and be incremented once
            // per added duration.
            return new CounterCreationDataCollection
            {
                new CounterCreationData(CounterAvgWmiHyperVPollerDuration,      string.Empty, PerformanceCounterType.AverageTimer32),                
                new CounterCreationData(CounterAvgWmiHyperVPollerDurationBase,  string.Empty, PerformanceCounterType.AverageBase),
                new CounterCreationData(CounterAvgWmiHyperVPollerIterator,      string.Empty, PerformanceCounterType.NumberOfItems64)
            };
        }

        private void SetupCounters()
        {
            bool countersAreDisabled = PerformanceCounters.IsDisabled("PollersVIM", false);

            Aggregate = new PerformanceCountersMultiProcess(PerfCounterCategoryAggregate, CreateCounterCollection());
            Aggregate.Disabled = countersAreDisabled;
            Aggregate.Initialize(TimeSpan.FromSeconds(1));

            // Example: in process 4242 these counters are published under the instance name
            // "PID:4242".
            Counters = new PerformanceCounters(PerfCounterCategoryPerInstance, CreateCounterCollection(), string.Format("PID:{0}", Process.GetCurrentProcess().Id));
            Counters.Disabled = countersAreDisabled;
            Counters.Initialize(TimeSpan.FromSeconds(1));
        }

        public void IncreaseAvgWmiHyperVPollerDuration(long elapsedTicks)
        {
            // Example: two polls of 30000 and 10000 ticks give a duration total of 40000 over a
            // base of 2, shown as an average of 20000 ticks, and the iterator counter reads 2.
            Aggregate.IncrementBy(CounterAvgWmiHyperVPollerDuration, elapsedTicks);
            Aggregate.Increment(CounterAvgWmiHyperVPollerDurationBase);
            Counters.IncrementBy(CounterAvgWmiHyperVPollerDuration, elapsedTicks);
            Counters.Increment(CounterAvgWmiHyperVPollerDurationBase);
            Aggregate.Increment(CounterAvgWmiHyperVPollerIterator);
            Counters.Increment(CounterAvgWmiHyperVPollerIterator);
        }
    }
}
