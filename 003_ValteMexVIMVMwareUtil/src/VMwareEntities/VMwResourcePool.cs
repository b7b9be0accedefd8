/*
 * Describes a resource pool as a flat set of properties, each tagged with the dotted path of the
 * server-side value it is read from. VMwareResultHelper.ProceedVMwObject creates an instance and
 * sets ObjectID, then SetFields copies each tagged property by matching its path
 * case-insensitively. A path that is absent or null leaves the property at its default, so numbers
 * read as 0, flags as false and times as DateTime.MinValue.
 */
using System;
using ValteMex.VIM.Contract;
using Vim25Api;

namespace ValteMex.VIM.VMware.Util.VMwareEntities
{
    [ClassName("ResourcePool")]
    public class VMwResourcePool : IVMwManagedObject
    {
        /// <summary>
        /// Has no PropertyName tag, so SetFields skips it; ProceedVMwObject fills it from the
        /// source object's Value before the tagged properties are copied.
        /// </summary>
        public string ObjectID { get; set; }

        [PropertyName("parent")]
        public ManagedObjectReference Parent { get; set; }

        [PropertyName("name")]
        public string Name { get; set; }

        [PropertyName("runtime.cpu.maxUsage")]
        public long CpuMaxUsage { get; set; }

        [PropertyName("runtime.cpu.overallUsage")]
        public long CpuOverallUsage { get; set; }

        [PropertyName("runtime.cpu.reservationUsedForVm")]
        public long CpuReservationUsedForVM { get; set; }

        [PropertyName("runtime.cpu.reservationUsed")]
        public long CpuReservationUsed { get; set; }

        [PropertyName("runtime.memory.maxUsage")]
        public long MemMaxUsage { get; set; }

        [PropertyName("runtime.memory.overallUsage")]
        public long MemOverallUsage { get; set; }

        [PropertyName("runtime.memory.reservationUsedForVm")]
        public long MemReservationUsedForVM { get; set; }

        [PropertyName("runtime.memory.reservationUsed")]
        public long MemReservationUsed { get; set; }

        [PropertyName("summary.config.lastModified")]
        public DateTime LastModifiedTime { get; set; }

        [PropertyName("summary.config.cpuAllocation.expandableReservation")]
        public bool CpuExpandable { get; set; }

        [PropertyName("summary.config.cpuAllocation.limit")]
        public long CpuLimit { get; set; }

        [PropertyName("summary.config.cpuAllocation.reservation")]
        public long CpuReservation { get; set; }

        /// <summary>
        /// When the fetched value's type is not assignable to this enum, SetFields passes it
        /// through VmwareVersionUtil.ConvertToVim25ApiVersion, and a null result leaves the default
        /// level.
        /// </summary>
        [PropertyName("summary.config.cpuAllocation.shares.level")]
        public SharesLevel CpuShareLevel { get; set; }

        [PropertyName("summary.config.cpuAllocation.shares.shares")]
        public int CpuShareCount { get; set; }

        [PropertyName("summary.config.memoryAllocation.expandableReservation")]
        public bool MemExpandable { get; set; }

        [PropertyName("summary.config.memoryAllocation.limit")]
        public long MemLimit { get; set; }

        [PropertyName("summary.config.memoryAllocation.reservation")]
        public long MemReservation { get; set; }

        [PropertyName("summary.config.memoryAllocation.shares.level")]
        public SharesLevel MemShareLevel { get; set; }

        [PropertyName("summary.config.memoryAllocation.shares.shares")]
        public int MemShareCount { get; set; }

        [PropertyName("configStatus")]
        public ManagedEntityStatus ConfigStatus { get; set; }

        [PropertyName("overallStatus")]
        public ManagedEntityStatus OverallStatus { get; set; }
    }
}
