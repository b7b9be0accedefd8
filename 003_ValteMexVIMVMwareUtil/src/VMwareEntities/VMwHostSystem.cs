/*
 * Describes one host as a set of settable properties with no logic of its own. Each property
 * except ObjectID carries a PropertyName attribute naming the dotted path its value corresponds
 * to, such as config.product.version. Some attributes also pass true as a second argument, and
 * every property marked that way is a VMwarePerformanceCounterValue whose name ends in .average.
 * The class implements IVMwManagedObject.
 */
using ValteMex.VIM.Contract;

using ValteMex.VIM.Common;
using ValteMex.VIM.Common.VMWareAPI;

namespace ValteMex.VIM.VMware.Util.VMwareEntities
{
    /// <summary>
    /// Carries the same string as CLASS_NAME below, so the attribute and the constant name one
    /// class.
    /// </summary>
    [ClassName("HostSystem")]
    public class VMwHostSystem : IVMwManagedObject
    {
        /// <summary>
        /// As a const, this value is copied into any code that references it when that code is
        /// compiled.
        /// </summary>
        public const string CLASS_NAME = "HostSystem";
        
        /// <summary>
        /// This is the only property without a PropertyName attribute, so no path string is tied to
        /// it.
        /// </summary>
        public string ObjectID { get; set; }
                
        [PropertyName("parent")]
        public Vim25Api.ManagedObjectReference Parent { get; set; }
        
        [PropertyName("name")]
        public string HostName { get; set; }
        
        [PropertyName("config.product.name")]
        public string ProductName { get; set; }

        [PropertyName("config.product.version")]
        public string ProductVersion { get; set; }

        [PropertyName("config.product.build")]
        public string Build { get; set; }

        [PropertyName("summary.hardware.model")]
        public string Model { get; set; }

        [PropertyName("summary.hardware.vendor")]
        public string Vendor { get; set; }

        [PropertyName("summary.hardware.cpuModel")]
        public string ProcessorType { get; set; }
        
        /// <summary>
        /// This is an int, while MemorySize below is a long, which can hold values above the int
        /// limit of 2,147,483,647.
        /// </summary>
        [PropertyName("summary.hardware.cpuMhz")]
        public int CpuMhz { get; set; }

        /// <summary>
        /// A short holds values only up to 32,767, for both the core count and the package count.
        /// </summary>
        [PropertyName("summary.hardware.numCpuCores")]
        public short CpuCoreCount { get; set; }

        [PropertyName("summary.hardware.numCpuPkgs")]
        public short CpuPkgCount { get; set; }
        
        [PropertyName("summary.hardware.memorySize")]
        public long MemorySize { get; set; }
        
        /// <summary>
        /// The property is named BiosSerial, but its attribute points at the hardware uuid path.
        /// </summary>
        [PropertyName("summary.hardware.uuid")]
        public string BiosSerial { get; set; }

        [PropertyName("summary.hardware.numNics")]
        public int NICCount { get; set; }
   
        [PropertyName("config.storageDevice.hostBusAdapter")]
        public Vim25Api.HostHostBusAdapter[] HostBusAdapters {get; set;}

        /// <summary>
        /// The second argument of true sets this and the other flagged entries apart from plain
        /// paths, and every flagged property has the counter value type.
        /// </summary>
        [PropertyName("cpu.usagemhz.average", true)]
        public VMwarePerformanceCounterValue CpuUsageMhz { get; set; }
       
        [PropertyName("cpu.usage.average", true)]
        public VMwarePerformanceCounterValue CpuLoad { get; set; }

        [PropertyName("mem.usage.average", true)]
        public VMwarePerformanceCounterValue MemUsage { get; set; }
        
        [PropertyName("runtime.connectionState")]
        public Vim25Api.HostSystemConnectionState ConnectionState { get; set; }

        [PropertyName("configStatus")]
        public Vim25Api.ManagedEntityStatus ConfigStatus { get; set; }
        
        [PropertyName("overallStatus")]
        public Vim25Api.ManagedEntityStatus OverallStatus { get; set; }

        [PropertyName("summary.config.product.productLineId")]
        public string ProductLineId { get; set; }

        /// <summary>
        /// The list of virtual network adapters which are used by the host for management traffic, e.x. communication with VCenter.
        /// </summary>
        [PropertyName("config.network.consoleVnic")]
        public Vim25Api.HostVirtualNic[] ConsoleVnic { get; set; }

        /// <summary>
        /// The list of vmkernel virtual network adapters i.e. hypervisor-level virtual network adapters.
        /// </summary>
        [PropertyName("config.network.vnic")]
        public Vim25Api.HostVirtualNic[] Vnic { get; set; }

        /// <summary>
        /// The list of physical network adapters on the server.
        /// </summary>
        [PropertyName("config.network.pnic")]
        public Vim25Api.PhysicalNic[] Pnic { get; set; }

        /// <summary>
        /// The list of port groups (a collection of virtual networking ports that have the same characteristics) defined for this host.
        /// </summary>
        [PropertyName("config.network.portgroup")]
        public Vim25Api.HostPortGroup[] Portgroup { get; set; }

        /// <summary>
        /// These three network values use the same flagged form as the CPU and memory values above.
        /// </summary>
        [PropertyName("net.usage.average", true)]
        public VMwarePerformanceCounterValue NetworkUsageRate { get; set; }

        [PropertyName("net.transmitted.average", true)]
        public VMwarePerformanceCounterValue NetworkTransmitRate { get; set; }

        [PropertyName("net.received.average", true)]
        public VMwarePerformanceCounterValue NetworkReceiveRate { get; set; }
    }    
}
