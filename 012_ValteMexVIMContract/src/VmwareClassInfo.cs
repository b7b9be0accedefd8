/*
 * Turns an entity type decorated with attributes into the VMware class name, the property paths
 * and the performance counter names to poll. Properties are included only if they have a
 * PropertyName whose ApiVersion is supported by the job's version. Each counter is given an ".all"
 * or ".one" suffix depending on the property's type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ValteMex.VIM.Common.VMWareAPI;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// Marked Serializable because descriptions are returned from extension code running in a
    /// sandbox domain.
    /// </summary>
    [System.Serializable] 
    public class VMwareClassDescription
    {
        public string ClassName { get; set; }
        public List<string> Properties { get; set; }
        public List<string> PerformanceCounters { get; set; }

        /// <summary>
        /// Throws a plain Exception when the type has no ClassName attribute. Properties without
        /// PropertyName, or that need a newer API than apiVersion, are skipped.
        /// </summary>
        public VMwareClassDescription(Type type, VmwareApiVersion apiVersion)
        {
            object[] attributes = type.GetCustomAttributes(typeof(ClassName), true);
            if (attributes == null || attributes.Length == 0)
            {
                throw new Exception();
            }

            string className = ((ClassName)attributes[0]).Name;
            List<string> props = new List<string>(); 
            List<string> perfCounters = new List<string>();
            PropertyInfo[] properties = type.GetProperties();
            foreach (PropertyInfo info in properties)
            {
                PropertyName attr = (PropertyName) info.GetCustomAttributes(typeof (PropertyName), true).FirstOrDefault();
                if (attr == null ||
                    VmwareApiVersionHelper.IsSupported(apiVersion, attr.ApiVersion) == false)
                {
                    continue;
                }

                if (attr.PerformanceCounter == false)
                {
                    props.Add(attr.PropName);
                    continue;
                }

                string counter;
                // For example, [PropertyName("cpu.usage", true)] on a property whose type accepts
                // a VMwarePerformanceCounterValueCollection yields "cpu.usage.all"; on any other
                // property type it yields "cpu.usage.one".
                if (info.PropertyType.IsAssignableFrom(typeof (VMwarePerformanceCounterValueCollection)))
                {
                    counter = string.Format("{0}.all", attr.PropName);
                }
                else
                {
                    counter = string.Format("{0}.one", attr.PropName);
                }
                perfCounters.Add(counter);
            }

            ClassName = className;
            Properties = props;
            PerformanceCounters = perfCounters;
        }

        /// <summary>
        /// Copies both sequences into new lists, so later changes to the caller's collections do
        /// not affect this description.
        /// </summary>
        public VMwareClassDescription(string className, IEnumerable<string> properties, IEnumerable<string> perfCounters)
        {
            ClassName = className;
            Properties = new List<string>(properties);
            PerformanceCounters = new List<string>(perfCounters);
        }
    }


    /// <summary>
    /// Marks an entity property with its VMware property path, whether it is a performance counter,
    /// and the lowest API version it needs.
    /// </summary>
    public class PropertyName : Attribute
    {
        public string PropName { get; set; } 
        public bool PerformanceCounter = false;
        /// <summary>
        /// The default is the enum's zero value, and IsSupported compares it numerically against
        /// the current version.
        /// </summary>
        public VmwareApiVersion ApiVersion = 0;
        

        public PropertyName(string propName)
        {
            this.PropName = propName;
        }

        public PropertyName(string propName, bool perfCnt)
        {
            this.PropName = propName;
            this.PerformanceCounter = perfCnt;
        }

        public PropertyName(string propName, bool perfCnt, VmwareApiVersion apiVersion)
        {
            PropName = propName;
            PerformanceCounter = perfCnt;
            ApiVersion = apiVersion;
        }

        public PropertyName(string propName, VmwareApiVersion apiVersion)
        {
            PropName = propName;
            ApiVersion = apiVersion;
        }
    }
}
