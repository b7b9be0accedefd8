using ValteMex.VIM.Contract;
using System;
using System.Collections.Generic;
using ValteMex.VIM.Common.VMWareAPI;

namespace ValteMex.VIM.VMware.Util.VMwareEntities
{
    /// <summary>
    /// Represents a VMware cluster (clusterComputeResource ManagedObject).
    /// </summary>
    [ClassName("ClusterComputeResource")]
    public class VMwCluster : IVMwManagedObject
    {
        /// <summary>
        /// Unique ID of this managed object (see IVMwManagedObject)
        /// </summary>
        public string ObjectID { get; set; }

        #region Mapped properties

        /// <summary>
        /// Reference to the parent object (maps to parent ManagedObject property) 
        /// </summary>
        [PropertyName("parent")]
        public Vim25Api.ManagedObjectReference Parent { get; set; }

        /// <summary>
        /// Name of this kernel (maps to name property)
        /// </summary>
        [PropertyName("name")]
        public string Name { get; set; }

        /// <summary>
        /// Reference to default resource pool (maps to resourcePool ManagedObject property)
        /// </summary>
        [PropertyName("resourcePool")]
        public Vim25Api.ManagedObjectReference ResourcePool { get; set; }

        /// <summary>
        /// List of hosts (reference to ManagedObjectReference) in this cluster (maps to host ManagedObject property)
        /// </summary>
        [PropertyName("host")]
        public Vim25Api.ManagedObjectReference[] Hosts { get; set; }


        // ClusterComputeResourceSummary properties

        /// <summary>
        /// Total available memory (maps to summary.totalMemory)
        /// </summary>
        [PropertyName("summary.totalMemory")]
        public long TotalMemory { get; set; }

        /// <summary>
        /// Total available CPU (maps to summary.totalCpu)
        /// </summary>
        [PropertyName("summary.totalCpu")]
        public int TotalCpu { get; set; }

        /// <summary>
        /// Total count of Cpu cores (maps to summary.numCpuCores)
        /// </summary>
        [PropertyName("summary.numCpuCores")]
        public short CpuCoreCount { get; set; }

        /// <summary>
        /// Total count of Cpu threads (maps to summary.numCpuThreads)
        /// </summary>
        /// <remarks>
        /// Value can be less than CpuCoreCount - in such case HyperThreading is disabled
        /// </remarks>
        [PropertyName("summary.numCpuThreads")]
        public short CpuThreadCount { get; set; }


        // ClusterServices property - CPU load & memory

        /// <summary>
        /// Cpu usage in cluster in MHz calculated by DRS (maps to clusterServices.effectivecpu.average)
        /// </summary>
        /// <remarks>
        /// API version: 2.5
        /// Performance counter sample: cpu.usagemhz.average
        /// </remarks>
        [PropertyName("clusterServices.effectivecpu.average", perfCnt: true)]
        public VMwarePerformanceCounterValue EffectiveCpu { get; set; }

        /// <summary>
        /// Memory usage in cluster in MB calculated by DRS (maps to clusterServices.effectivemem.average)
        /// </summary>
        /// <remarks>
        /// API version: 2.5
        /// Performance counter sample: mem.consumed.average
        /// </remarks>
        [PropertyName("clusterServices.effectivemem.average", perfCnt: true)]
        public VMwarePerformanceCounterValue EffectiveMemory { get; set; }

        // DRS configuration

        /// <summary>
        /// Default DRS behaviour for VMs inside this cluster (maps to configuration.drsConfig.defaultVmBehavior)
        /// </summary>
        [PropertyName("configuration.drsConfig.defaultVmBehavior")]
        public Vim25Api.DrsBehavior DrsBehaviour { get; set; }

        /// <summary>
        /// DRS status in cluster resource (maps to configuration.drsConfig.enabled)
        /// </summary>
        [PropertyName("configuration.drsConfig.enabled")]
        public bool DrsSatus { get; set; }

        /// <summary>
        /// DRS vmotion rate (maps to configuration.drsConfig.vmotionRate)
        /// DRS aggressiveness in balancing cluster load by migrating machines. Higher value (~5) = more balancing operations, lower value (~1) = less balancing.
        /// Possible values are 1 to 5
        /// </summary>
        [PropertyName("configuration.drsConfig.vmotionRate")]
        public int DrsVmotionRate { get; set; }

        // HA configuration

        /// <summary>
        /// Status of HA admission control (maps to configuration.dasConfig.admissionControlEnabled)
        /// </summary>
        [PropertyName("configuration.dasConfig.admissionControlEnabled")]
        public bool HaAdmissionControlStatus { get; set; }

        /// <summary>
        /// HA status in cluster resource (maps to configuration.dasConfig.enabled)
        /// </summary>
        [PropertyName("configuration.dasConfig.enabled")]
        public bool HaStatus { get; set; }

        /// <summary>
        /// Maximum failures to tolerate in current cluster (maps to configuration.dasConfig.failoverLevel)
        /// Value 0 means that HA automatic failover protection must be disabled
        /// </summary>
        [PropertyName("configuration.dasConfig.failoverLevel")]
        public int HaFailoverLevel { get; set; }


        // Status of the configuration module

        /// <summary>
        /// Configuration Status (maps to configStatus property)
        /// </summary>
        /// <remarks>
        /// Schema name: MoRef:ManagedEntity:configStatus
        /// </remarks>
        [PropertyName("configStatus")]
        public Vim25Api.ManagedEntityStatus ConfigStatus { get; set; }

        /// <summary>
        /// Overall Status (maps to overallStatus property).
        /// </summary>
        /// <remarks>
        /// Schema name: MoRef:ManagedEntity:overallStatus
        /// </remarks>
        [PropertyName("overallStatus")]
        public Vim25Api.ManagedEntityStatus OverallStatus { get; set; }        

        // Performance counters

        /// <summary>
        /// Cpu usage in MHz (maps to cpu.usagemhz.average performance counter)
        /// </summary>
        [PropertyName("cpu.usagemhz.average", true, VmwareApiVersion.Version40)]
        public VMwarePerformanceCounterValue CpuUsageMhz { get; set; }

        /// <summary>
        /// Cpu load (maps to cpu.usage.average performance counter)
        /// </summary>
        [PropertyName("cpu.usage.average", true, VmwareApiVersion.Version40)]
        public VMwarePerformanceCounterValue CpuLoad { get; set; }

        /// <summary>
        /// Consumed memory in KB (maps to mem.consumed.average performance counter)
        /// </summary>
        [PropertyName("mem.consumed.average", true, VmwareApiVersion.Version40)]
        public VMwarePerformanceCounterValue MemConsumedKB { get; set; }

        /// <summary>
        /// Memory overhead in KB (maps to mem.overhead.average performance counter)
        /// </summary>
        [PropertyName("mem.overhead.average", true, VmwareApiVersion.Version40)]
        public VMwarePerformanceCounterValue MemOverheadKB { get; set; }

        /// <summary>
        /// Total memory in MB (maps to mem.totalmb.average performance counter)
        /// </summary>
        [PropertyName("mem.totalmb.average", true, VmwareApiVersion.Version40)]
        public VMwarePerformanceCounterValue MemTotalMB { get; set; }

        #endregion
    }



    /// <summary>
    /// Represents a VMware folder (Folder ManagedObject).
    /// </summary>
    [ClassName("Folder")]
    public class VMwFolder : IVMwManagedObject
    {
        /// <summary>
        /// Unique ID of this managed object (see IVMwManagedObject)
        /// </summary>
        public string ObjectID { get; set; }

        #region Mapped properties

        /// <summary>
        /// Reference to the parent object (maps to parent ManagedObject property) 
        /// </summary>
        [PropertyName("parent")]
        public Vim25Api.ManagedObjectReference Parent { get; set; }

        /// <summary>
        /// Name of this kernel (maps to name property)
        /// </summary>
        [PropertyName("name")]
        public string Name { get; set; }


        #endregion
    }

    /// <summary>
    /// Service instance information obtained from service via RetrieveServiceInfo call
    /// </summary>
    public class VMwServiceInstanceInfo
    {
        /// <summary>
        /// These are plain holders; ToString is their only behavior.
        /// </summary>
        public string Name { get; set; }        
        public string Build { get; set; }        
        public string Version { get; set; }       

        public override string ToString()
        {
            return string.Format("[VMwServiceInstanceInfo] Name: {0}, Build: {1}, Version: {2}", Name, Build, Version);
        }
    }


    /// <summary>
    /// Parent has no PropertyName mapping here, unlike the cluster and folder entities, so whatever
    /// reads these attributes does not request it for datacenters.
    /// </summary>
    [ClassName("Datacenter")]
    public class VMwDatacenter : IVMwManagedObject
    {
        /// <summary>
        /// Unique ID of this managed object (see IVMwManagedObject)
        /// </summary>
        public string ObjectID { get; set; }

        #region Mapped properties

        /// <summary>
        /// Reference to the parent object
        /// </summary>
        public Vim25Api.ManagedObjectReference Parent { get; set; }

        /// <summary>
        /// Name of this kernel (maps to name property)
        /// </summary>
        [PropertyName("name")]
        public string Name { get; set; }


        /// <summary>
        /// Configuration Status (maps to configStatus property)
        /// </summary>
        /// <remarks>
        /// Schema name: MoRef:ManagedEntity:configStatus
        /// </remarks>
        [PropertyName("configStatus")]
        public Vim25Api.ManagedEntityStatus ConfigStatus { get; set; }

        /// <summary>
        /// Overall Status (maps to overallStatus property)
        /// </summary>
        /// <remarks>
        /// Schema name: MoRef:ManagedEntity:overallStatus
        /// </remarks>
        [PropertyName("overallStatus")]
        public Vim25Api.ManagedEntityStatus OverallStatus { get; set; }

        #endregion
    }
}
