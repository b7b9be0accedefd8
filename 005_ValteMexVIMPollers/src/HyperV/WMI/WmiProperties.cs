namespace ValteMex.VIM.Pollers.HyperV.WMI
{
	// The properties the Hyper-V poller reads from each WMI class; the member names are the query's
	// select list (Enum.GetNames), so they are spelled as WMI names the properties.

	internal enum Win32ComputerSystemProperties
	{
		DNShostname,
		Model,
		Manufacturer
	}

	internal enum Win32OperatingSystemProperties
	{
		CSName,
		Caption,
		TotalVisibleMemorySize,
		FreePhysicalMemory,
		SystemDirectory
	}

	internal enum CIMDataFile
	{
		Version
	}

	internal enum Win32Processor
	{
		Name,
		CurrentClockSpeed,
		NumberOfCores
	}

	internal enum Win32PerfFormattedDataPerfOSProcessor
	{
		PercentProcessorTime
	}

	internal enum Win32ServerFeature
	{
		Name
	}

	internal enum Win32PerfFormattedDataTcpipNetworkInterface
	{
		BytesTotalPersec,
		BytesSentPersec,
		BytesReceivedPersec
	}

	internal enum Win32NetworkAdapter
	{
		Speed
	}

	internal enum MsvmComputerSystem
	{
		Name,
		ElementName,
		HealthState,
		OperationalStatus,
		EnabledState
	}

	internal enum MsvmKvpExchangeComponent
	{
		SystemName,
		GuestIntrinsicExchangeItems
	}

	/// <summary>
	/// The keys of a guest's intrinsic key-value pairs.
	/// </summary>
	internal enum GuestIntrinsicExchangeItems
	{
		FullyQualifiedDomainName,
		OSName,
		NetworkAddressIPv4,
		NetworkAddressIPv6
	}

	internal enum MsvmVirtualSystemSettingData
	{
		SystemName,
		InstanceID
	}

	internal enum MsvmEmulatedEthernetPortSettingData
	{
		InstanceID,
		Address
	}

	internal enum MsvmSyntheticEthernetPortSettingData
	{
		InstanceID,
		Address
	}

	internal enum Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter
	{
		Name,
		BytesPersec,
		BytesReceivedPersec,
		BytesSentPersec
	}

	/// <summary>
	/// The summary figures requested from GetSummaryInformation; the values are the codes WMI expects.
	/// </summary>
	internal enum VirtualSystemSettingData : uint
	{
		ElementName = 1,
		ProcessorLoad = 101,
		MemoryUsage = 103,
		MemoryAvailable = 112
	}
}
