/*
 * Turns raw query results into typed entity objects by reflection. ProceedVMwObject takes the raw
 * objects grouped under one managed object type, creates a T for each, sets its ObjectID and hands
 * it to SetFields. SetFields indexes the raw property values and counter samples by name, then
 * walks T's public properties and copies each one whose PropertyName attribute names a present
 * value. Results are appended to the caller's list, which is never cleared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ValteMex.Logging;
using ValteMex.VIM.Common.VMWareAPI;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util.VMwareService;

namespace ValteMex.VIM.VMware.Util
{
    public static class VMwareResultHelper
    {
        static readonly Log log = new Log();

        public static void ProceedVMwObject<T>(string managedObjectType, Dictionary<string, List<VMwareObject>> classObjects, List<T> resultList) where T : IVMwManagedObject, new()
        {
            log.DebugFormat("Processing {0}", managedObjectType);
            // A type with no results leaves resultList unchanged; only the debug line is written.
            if (classObjects.ContainsKey(managedObjectType))
            {
                T tempObject;

                foreach (var o in classObjects[managedObjectType])
                {
                    tempObject = new T();
                    // Set here because SetFields copies only tagged properties.
                    tempObject.ObjectID = o.Value;
                    SetFields(o, tempObject);
                    resultList.Add(tempObject);
                }
            }
        }

        static void SetFields<T>(VMwareObject sourceObject, T destinationObject)
        {
            // Lookup ignores case, so a tag of "Name" matches a fetched "name". Two fetched
            // properties differing only in case make ToDictionary throw ArgumentException.
            Dictionary<string, object> properties = sourceObject.Properties.ToDictionary(q => q.Property, q => q.Value, StringComparer.OrdinalIgnoreCase);
            Dictionary<string, VMwarePerformanceCounterValueCollection> performanceCounterValues = new Dictionary<string, VMwarePerformanceCounterValueCollection>();
            // Samples that share a counter name are grouped in arrival order. With three
            // cpu.usage.average samples, the collection holds all three and index 0 is the first
            // received.
            foreach (var performanceCounterValue in sourceObject.PerformanceCounterValues)
            {
                if (performanceCounterValues.ContainsKey(performanceCounterValue.CounterName))
                {
                    performanceCounterValues[performanceCounterValue.CounterName].Add(performanceCounterValue);
                }
                else
                {
                    performanceCounterValues[performanceCounterValue.CounterName] = new VMwarePerformanceCounterValueCollection() { performanceCounterValue };
                }
            }

            var destinationType = destinationObject.GetType();
            foreach (var pi in destinationType.GetProperties())
            {
                // Only the first PropertyName attribute counts, inherited ones included.
                var attribute = (PropertyName)pi.GetCustomAttributes(typeof(PropertyName), true).FirstOrDefault();
                if (attribute == null)
                    continue;
                if (!attribute.PerformanceCounter)
                {
                    object value;
                    if (properties.TryGetValue(attribute.PropName, out value) && value != null)
                    {
                        // Assigning only when the runtime type fits keeps SetValue from throwing
                        // on a mismatch.
                        if (pi.PropertyType.IsAssignableFrom(value.GetType()))
                        {
                            pi.SetValue(destinationObject, value, null);
                        }
                        else
                        {
                            value = VmwareVersionUtil.ConvertToVim25ApiVersion(value, pi.PropertyType);
                            if (value != null)
                            {
                                pi.SetValue(destinationObject, value, null);
                            }
                        }
                    }
                }
                else
                {
                    bool valueSet = false;
                    VMwarePerformanceCounterValueCollection value;
                    if (performanceCounterValues.TryGetValue(attribute.PropName, out value) && value != null && value.Count > 0)
                    {
                        // Checks run from most to least specific. An object-typed property matches
                        // the first check and receives the first sample, a collection-typed
                        // property gets every sample, and a double gets the first sample's Value.
                        if (pi.PropertyType.IsAssignableFrom(typeof(VMwarePerformanceCounterValue)))
                        {
                            pi.SetValue(destinationObject, value[0], null);
                            valueSet = true;
                        }
                        else if (pi.PropertyType.IsAssignableFrom(typeof(VMwarePerformanceCounterValueCollection)))
                        {
                            pi.SetValue(destinationObject, value, null);
                            valueSet = true;
                        }
                        else if (pi.PropertyType.IsAssignableFrom(typeof(double)))
                        {
                            pi.SetValue(destinationObject, value[0].Value, null);
                            valueSet = true;
                        }
                        else
                        {
                            log.ErrorFormat("Performance counter property '{0}' is of type {1} which is not VMwarePerformanceCounterValue nor double.", pi.Name, pi.PropertyType.FullName);
                        }
                    }
                    // Runs for both a missing counter and an unsupported type. A reference-type
                    // property gets a fresh instance, and Activator.CreateInstance throws if it
                    // has no parameterless constructor; value types keep their default.
                    if (!valueSet && !pi.PropertyType.IsValueType)
                        pi.SetValue(destinationObject, Activator.CreateInstance(pi.PropertyType), null);
                }
            }
        }
    }
}
