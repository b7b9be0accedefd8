using System;
using System.Collections.Generic;

namespace ValteMex.VIM.Common.VMWareAPI
{
    /// <summary>
    /// One sample of a performance counter ("group.name.rollup").
    /// </summary>
    [Serializable]
    public class VMwarePerformanceCounterValue
    {
        public string CounterName { get; set; }
        public double Value { get; set; }
    }

    /// <summary>
    /// The samples of one counter in arrival order.
    /// </summary>
    [Serializable]
    public class VMwarePerformanceCounterValueCollection : List<VMwarePerformanceCounterValue>
    {
    }
}
