/*
 * Describes a virtual machine for the same reflection-driven fill as the other entities. ObjectID
 * comes from the source object's Value, and each property with a PropertyName tag is read by its
 * dotted path from the fetched values. Most tags name plain properties. The last six pass true as
 * a second argument and name counter series such as cpu.usage.average. SetFields fills those from
 * samples grouped by counter name, not from the property values.
 */
using System;
using ValteMex.VIM.Common.VMWareAPI;
using ValteMex.VIM.Contract;
using Vim25Api;

namespace ValteMex.VIM.VMware.Util.VMwareEntities
{
    [ClassName("VirtualMachine")]
    public class VMwVirtualMachine : IVMwManagedObject
    {
        public const string CLASS_NAME = "VirtualMachine";

        public string ObjectID { get; set; }

        /// <summary>
        /// Untagged, so SetFields leaves it null; the tagged Host and ResourcePool references are
        /// the ones it fills.
        /// </summary>
        public ManagedObjectReference Parent { get; set; }

        [PropertyName("summary.runtime.host")]
        public ManagedObjectReference Host { get; set; }

        [PropertyName("resourcePool")]
        public ManagedObjectReference ResourcePool { get; set; }

        [PropertyName("name")]
        public string Name { get; set; }

        [PropertyName("guest.ipAddress")]
        public string IPAddress { get; set; }

        [PropertyName("guest.guestState")]
        public string GuestState { get; set; }

        [PropertyName("guest.toolsStatus")]
        public VirtualMachineToolsStatus GuestToolsStatus { get; set; }

        [PropertyName("guest.toolsVersion")]
        public string GuestToolsVersion { get; set; }

        [PropertyName("guest.guestFamily")]
        public string GuestFamily { get; set; }

        [PropertyName("guest.hostName")]
        public string GuestDnsName { get; set; }

        [PropertyName("config.guestFullName")]
        public string GuestOS { get; set; }

        [PropertyName("config.files.vmPathName")]
        public string ConfigFile { get; set; }

        /// <summary>
        /// Assigned directly when the fetched value's runtime type fits the array type. Otherwise
        /// the VmwareVersionUtil conversion is tried, and a null result leaves the array null.
        /// </summary>
        [PropertyName("config.datastoreUrl")]
        public VirtualMachineConfigInfoDatastoreUrlPair[] DataStoresUrl { get; set; }

        [PropertyName("config.files.logDirectory")]
        public string LogDirectory { get; set; }

        [PropertyName("config.uuid")]
        public string UUID { get; set; }

        [PropertyName("summary.config.memorySizeMB")]
        public Int32 MemorySizeMB { get; set; }

        [PropertyName("summary.quickStats.guestMemoryUsage")]
        public Int32 GuestMemoryUsageMB { get; set; }

        [PropertyName("summary.quickStats.hostMemoryUsage")]
        public Int32 HostMemoryUsageMB { get; set; }

        [PropertyName("guest.net")]
        public GuestNicInfo[] NetworkInfo { get; set; }

        [PropertyName("config.hardware.device")]
        public VirtualDevice[] Devices { get; set; }

        [PropertyName("summary.config.numEthernetCards")]
        public Int32 NicCount { get; set; }

        [PropertyName("summary.config.numVirtualDisks")]
        public Int32 VDisksCount { get; set; }

        [PropertyName("summary.config.numCpu")]
        public Int32 CpuCount { get; set; }

        [PropertyName("summary.quickStats.overallCpuUsage")]
        public Int32 CpuSharesMhz { get; set; }

        [PropertyName("runtime.powerState")]
        public VirtualMachinePowerState PowerState { get; set; }

        /// <summary>
        /// An absent or null boot time leaves DateTime.MinValue, which the type alone cannot tell
        /// apart from a real value.
        /// </summary>
        [PropertyName("runtime.bootTime")]
        public DateTime BootTime { get; set; }

        [PropertyName("configStatus")]
        public ManagedEntityStatus ConfigStatus { get; set; }

        [PropertyName("overallStatus")]
        public ManagedEntityStatus OverallStatus { get; set; }

        /// <summary>
        /// When handled as a performance counter, this gets the first sample collected under its
        /// counter name. With no samples it keeps its default, or gets a fresh instance from its
        /// parameterless constructor if VMwarePerformanceCounterValue is a reference type.
        /// </summary>
        [PropertyName("cpu.usage.average", true)]
        public VMwarePerformanceCounterValue CpuUsage { get; set; }

        [PropertyName("cpu.usagemhz.average", true)]
        public VMwarePerformanceCounterValue CpuUsageMHz { get; set; }

        [PropertyName("mem.usage.average", true)]
        public VMwarePerformanceCounterValue MemoryUsage { get; set; }

        [PropertyName("net.usage.average", true)]
        public VMwarePerformanceCounterValue NetworkUsageRate { get; set; }

        [PropertyName("net.transmitted.average", true)]
        public VMwarePerformanceCounterValue NetworkTransmitRate { get; set; }

        [PropertyName("net.received.average", true)]
        public VMwarePerformanceCounterValue NetworkReceiveRate { get; set; }
    }
}
