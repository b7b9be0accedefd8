/*
 * Holds one virtual machine as polled data: its identity, power and guest state, addresses and
 * usage figures. It travels by DataContract serialization in the Virtualization schema namespace
 * and is also marked for binary serialization. Each usage figure is a Statistics with average,
 * maximum and minimum.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// A virtual machine of a host and its polled figures (memory in bytes and MB, rates in KB/s, CPU in
	/// percent and MHz).
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class VirtualMachine
	{
		/// <summary>
		/// Gives every list and Statistics member an empty instance, so code filling a new machine
		/// can add addresses or set Avg, Max and Min without null checks. A DataContract
		/// deserializer does not run this constructor, so members absent from the message stay
		/// null.
		/// </summary>
		public VirtualMachine()
		{
			IPAddresses = new List<string>();
			MACAddresses = new List<string>();
			CpuUsage = new Statistics();
			CpuUsageMHz = new Statistics();
			MemoryUsage = new Statistics();
			MemoryUsageMB = new Statistics();
			NetworkUsageRate = new Statistics();
			NetworkReceiveRate = new Statistics();
			NetworkTransmitRate = new Statistics();
		}

		[DataMember] public string ManagedObjectID { get; set; }
		[DataMember] public Guid UUID { get; set; }
		[DataMember] public string Name { get; set; }
		[DataMember] public VirtualMachineState PowerState { get; set; }
		[DataMember] public GuestState GuestState { get; set; }
		[DataMember] public VimManagedStatus ManagedStatus { get; set; }
		[DataMember] public string GuestDnsName { get; set; }
		[DataMember] public string GuestName { get; set; }
		[DataMember] public string IPAddress { get; set; }
		[DataMember] public List<string> IPAddresses { get; set; }
		[DataMember] public List<string> MACAddresses { get; set; }
		[DataMember] public int CPUShares { get; set; }
		/// <summary>
		/// Nullable, unlike MemoryShares, so an unset configured memory stays distinct from zero.
		/// </summary>
		[DataMember] public long? MemoryConfigured { get; set; }
		[DataMember] public long MemoryShares { get; set; }
		[DataMember] public Statistics CpuUsage { get; set; }
		[DataMember] public Statistics CpuUsageMHz { get; set; }
		[DataMember] public Statistics MemoryUsage { get; set; }
		[DataMember] public Statistics MemoryUsageMB { get; set; }
		[DataMember] public Statistics NetworkUsageRate { get; set; }
		[DataMember] public Statistics NetworkReceiveRate { get; set; }
		[DataMember] public Statistics NetworkTransmitRate { get; set; }
	}
}
