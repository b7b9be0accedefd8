using System;
using System.Collections.Generic;

namespace ValteMex.VIM.Common.VMWareAPI
{
    /// <summary>
    /// A managed object fetched from a VMware server: its id, property values by path and counter samples.
    /// </summary>
    [Serializable]
    public class VMwareObject
    {
        public string Value { get; set; }
        public List<VMwareObjectProperty> Properties { get; set; }
        public List<VMwarePerformanceCounterValue> PerformanceCounterValues { get; set; }

        public VMwareObject()
        {
            Properties = new List<VMwareObjectProperty>();
            PerformanceCounterValues = new List<VMwarePerformanceCounterValue>();
        }
    }

    /// <summary>
    /// One property path of a managed object and its value.
    /// </summary>
    [Serializable]
    public class VMwareObjectProperty
    {
        public string Property { get; set; }
        public object Value { get; set; }
    }
}
