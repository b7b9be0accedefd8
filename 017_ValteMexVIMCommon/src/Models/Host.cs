/*
 * Data contract of a virtualization host. It is filled partly from VIM_Hosts and partly by
 * polling, and it carries its identity, product details, enum states and seven Statistics series.
 */
using System;
using System.Runtime.Serialization;

namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// A virtualization host: what is known of it and its polled figures (memory in bytes and MB, rates in
	/// KB/s, capacity in kbit/s, loads in percent).
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class Host
	{
		/// <summary>
		/// Every Statistics property starts as an empty instance, so a host read from VIM_Hosts,
		/// which sets none of them, never holds null there. DataContractSerializer does not run
		/// this constructor, so deserialized hosts hold whatever the data carries.
		/// </summary>
		public Host()
		{
			MemUsageMB = new Statistics();
			MemUsage = new Statistics();
			CpuLoad = new Statistics();
			NetworkUsageRate = new Statistics();
			NetworkTransmitRate = new Statistics();
			NetworkReceiveRate = new Statistics();
			NetworkUtilization = new Statistics();
		}

		/// <summary>
		/// HostDAL.InsertUpdateHost treats an ID above zero as a stored row; 0 means the host has
		/// not been inserted yet.
		/// </summary>
		[DataMember] public int ID { get; set; }
		/// <summary>
		/// This is the Orion node the host belongs to; GetHostByNode looks hosts up by it.
		/// </summary>
		[DataMember] public int NodeID { get; set; }
		[DataMember] public string IPAddress { get; set; }
		[DataMember] public string HostName { get; set; }
		[DataMember] public string Model { get; set; }
		[DataMember] public string Vendor { get; set; }
		[DataMember] public string VMwareProductName { get; set; }
		[DataMember] public string VMwareProductVersion { get; set; }
		[DataMember] public string ProcessorType { get; set; }
		/// <summary>
		/// ManagedStatus, PollingMethod, Platform and HostStatus are stored in VIM_Hosts as their
		/// integer values.
		/// </summary>
		[DataMember] public VimManagedStatus ManagedStatus { get; set; }
		[DataMember] public HostPollingMethod PollingMethod { get; set; }
		[DataMember] public VirtualizationPlatform Platform { get; set; }
		[DataMember] public HostStatus HostStatus { get; set; }
		[DataMember] public int VmCount { get; set; }
		[DataMember] public int VmRunningCount { get; set; }
		[DataMember] public int CpuMhz { get; set; }
		[DataMember] public int CpuPkgCount { get; set; }
		/// <summary>
		/// Null means the core count is unknown, unlike the other counts, which default to 0.
		/// </summary>
		[DataMember] public int? CpuCoreCount { get; set; }
		[DataMember] public long MemorySize { get; set; }
		[DataMember] public int NetworkCapacityKbps { get; set; }
		[DataMember] public Statistics MemUsageMB { get; set; }
		[DataMember] public Statistics MemUsage { get; set; }
		[DataMember] public Statistics CpuLoad { get; set; }
		[DataMember] public Statistics NetworkUsageRate { get; set; }
		[DataMember] public Statistics NetworkTransmitRate { get; set; }
		[DataMember] public Statistics NetworkReceiveRate { get; set; }
		[DataMember] public Statistics NetworkUtilization { get; set; }
	}
}
