namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// The virtualization platform of a host. VMware is 0: the VMware discovery stores it as a number.
	/// </summary>
	public enum VirtualizationPlatform
	{
		VMware = 0,
		HyperV = 1
	}

	public enum VimManagedStatus
	{
		Unknown = 0,
		Normal,
		NotManaged,
		NotInMaintenance,
		MaintenanceMode,
		Disconnected
	}

	/// <summary>
	/// How a host is polled.
	/// </summary>
	public enum HostPollingMethod
	{
		WMI,
		HyperVProvider
	}

	public enum HostStatus
	{
		Discovered
	}

	public enum VirtualMachineStateType
	{
		Unknown = 0,
		PoweredOn,
		PoweredOff,
		Degraded,
		Creating,
		Stopping,
		Inoperable,
		Starting,
		Snapshot,
		Saving,
		Deleting
	}

	public enum GuestStateType
	{
		Running,
		Inactive
	}
}
