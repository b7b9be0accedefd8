using System;
using System.Runtime.Serialization;

namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// The power state of a virtual machine.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class VirtualMachineState
	{
		/// <summary>
		/// The EnabledState codes a virtualization host reports for a VM's devices: 2 running, 3 off, and
		/// 32771, the state in which the VM is inoperable and reports no valid figures.
		/// </summary>
		public enum DevicesStateType : ushort
		{
			Enabled = 2,
			Disabled = 3,
			Invalid = 32771
		}

		[DataMember]
		public VirtualMachineStateType StateType { get; set; }
	}

	/// <summary>
	/// Whether the guest operating system of a virtual machine runs.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class GuestState
	{
		[DataMember]
		public GuestStateType StateType { get; set; }
	}

	/// <summary>
	/// One polled figure: its average, maximum and minimum over the poll.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
	public class Statistics
	{
		[DataMember]
		public double Avg { get; set; }

		[DataMember]
		public double Max { get; set; }

		[DataMember]
		public double Min { get; set; }

		public override string ToString()
		{
			return Avg == Max && Avg == Min ? Avg.ToString("0.##") : string.Format("{0:0.##} ({1:0.##}..{2:0.##})", Avg, Min, Max);
		}
	}
}
