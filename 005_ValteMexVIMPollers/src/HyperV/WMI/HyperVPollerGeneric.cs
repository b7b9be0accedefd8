/*
 * Polls a Hyper-V host over WMI and builds one result that holds host facts, host load figures and
 * a list of virtual machines with their state, guest data, addresses and network rates. DoPoll
 * opens a root\cimv2 connection and runs the Fill methods in a fixed order: host system, OS and
 * memory, processors, CPU load, host network, then a separate root\virtualization pass that
 * creates the VM list, and last the per-VM adapter rates, which need that list. Later steps read
 * values that earlier steps stored, such as core count and clock speed for VM CPU MHz. DoInventory
 * separately gathers guest IP addresses from key-value exchange data and filters them by a
 * configured pattern.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Management;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.XPath;
using log4net;
using ValteMex.Net.WMI;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.Common;
using ValteMex.VIM.Common.Extensions;
using ValteMex.VIM.Common.Helpers;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Pollers.HyperV.Poller;
using ValteMex.VIM.Pollers.HyperV.Results;
using ValteMex.VIM.Pollers.HyperV.Settings;
using ValteMex.VIM.Strings;

namespace ValteMex.VIM.Pollers.HyperV.WMI
{
	public class HyperVPollerGeneric : HyperVPollerBase
	{
		/// <summary>
		/// Identifier handed to the base constructor to name this poller kind.
		/// </summary>
		public static readonly string PollerType = "N.HyperV.WMI.Generic";
		/// <summary>
		/// Read once when the type is first used. An empty value turns off pattern filtering in
		/// FilterVmIpAddress, and the same value is passed to ChooseBestAddress when a VM's main
		/// address is picked.
		/// </summary>
		protected static readonly string IgnoredIpAddrRegex = ConfigSettingHelper.GetString("IgnoredIpAddrRegex", String.Empty);

		public HyperVPollerGeneric()
			: base(PollerType)
		{
		}

		/// <summary>
		/// Runs the whole poll and returns a compressed result unless a WMI exception escapes. The
		/// early return after the virtualization pass and normal completion both go through the
		/// finally block, so the log context entry is removed and Compress runs in either case.
		/// Outcome becomes Success only after all steps and the VM counts are done. Any non-WMI
		/// exception marks it Failed and keeps whatever was filled so far.
		/// </summary>
		protected override PollerResultBase DoPoll(PollerSettingsBase pollerSettings)
		{
			LogPollDetails(LoggingPhase.Start);
			const string NodeIdPropertyName = "NodeId";
			HyperVPollerResult retVal = new HyperVPollerResult();
			Host hyperVHost = retVal.HyperVHost;
			HyperVPollerSettings settings = (HyperVPollerSettings)pollerSettings;
			// The node id goes into log4net's thread context so every log line written during this
			// poll carries it. The finally block removes it so a reused thread does not tag later
			// work with a stale id.
			ThreadContext.Properties[NodeIdPropertyName] = settings.NodeId;

			try
			{
				hyperVHost.IPAddress = Settings.TargetIP.ToString();
				hyperVHost.ManagedStatus = VimManagedStatus.Normal;

				// Poller WMI root namespace is set to root\cimv2, so we can use default settings.
				hyperVHost.PollingMethod = HostPollingMethod.WMI;
				// A null query yields a request that carries only connection settings, used here
				// just to open the cimv2 connection that all host queries share.
				var wmiRequest = CreateWmiRequest(null);

				using (WmiConnection cimv2Connection = Manager.OpenConnection(wmiRequest))
				{
					// Basic computer system information
					FillHostComputerSystemInfo(cimv2Connection, hyperVHost);

					// Basic operating system information
					FillHostOperatingSystemInfo(cimv2Connection, hyperVHost);

					// Basic processor information
					FillHostProcessorInfo(cimv2Connection, hyperVHost);

					// Processor statistics
					FillHostProcessorStatistics(cimv2Connection, hyperVHost);

					// Network statistics
					FillHostNetworkStatistics(cimv2Connection, hyperVHost);

					// Host information The VM info. (From Msvm_ComputerSystem MEO's)
					FillHostAndVirtualMachinesInfo(retVal);

					// Check to make sure we can merely get the controller
					if (retVal.Outcome == ResultState.Failed)
					{
						// FillHostAndVirtualMachinesInfo sets Failed when it finds no management
						// service or no host row. Returning here skips the VM network statistics
						// and the counts, and the finally block still runs.
						return retVal;
					}

					// Virtual computer systems
					FillVirtualMachinesStatistics(cimv2Connection, retVal.VirtualMachines);

				} // connection to root\cimv2 opened here closed

				// calculates HostVmCount and HostVmRunningCount from VMs result list count
				hyperVHost.VmCount = retVal.VirtualMachines.Count;
				// A VM counts as running only when its power state type is PoweredOn. Any other
				// state type returned by GetVmPowerState is left out.
				hyperVHost.VmRunningCount = retVal.VirtualMachines.Count(vm => vm.PowerState.StateType == VirtualMachineStateType.PoweredOn);

				// Set final outcome
				retVal.Outcome = ResultState.Success;
			}
			catch (WmiExceptionBase ex)
			{
				// WMI-layer failures are logged only at debug level here because the rethrow hands
				// them to the base class, while any other exception is turned into a Failed
				// outcome below.
				log.Debug("Hyper-V poller: WMI error detected:", ex);
				throw; // throw for retry mechanism at poller base 
			}
			catch (Exception ex)
			{
				retVal.Outcome = ResultState.Failed;
				log.Error("HyperVPollerGeneric.DoPoll(...) encountered an error.", ex);
			}
			finally
			{
				if (log.IsVerboseEnabled)
				{
					// Just to see how disk info is getting filled - cannot do on Normal poll because of performance
					LogPollDetails(LoggingPhase.OneTime, retVal.HyperVHost);
					foreach (var vm in retVal.VirtualMachines)
					{
						LogPollDetails(LoggingPhase.OneTime, vm);
					}
				}
				LogPollDetails(LoggingPhase.End, retVal);
				ThreadContext.Properties.Remove(NodeIdPropertyName);
				// Compress is the last step, so it sees every value set above.
				retVal.Compress();
			}

			return retVal;
		}

		/// <summary>
		/// Reads name, model and manufacturer from the first Win32_ComputerSystem row only; the
		/// break leaves any further rows unread. If no row comes back, the host fields keep their
		/// earlier values, and the OS step then fills the name from CSName.
		/// </summary>
		protected virtual void FillHostComputerSystemInfo(WmiConnection cimv2Connection, Host hostResult)
		{
			LogPollDetails(LoggingPhase.Start);
			var query = WmiQueryBuilder.GetSelectQuery("win32_ComputerSystem", Enum.GetNames(typeof(Win32ComputerSystemProperties)));
			var wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				while (result.Read())
				{
					hostResult.HostName = WmiReaderHelper.ReadValue<string>(result, Win32ComputerSystemProperties.DNShostname.ToString()); // hostname
					hostResult.Model = WmiReaderHelper.ReadValue<string>(result, Win32ComputerSystemProperties.Model.ToString());
					hostResult.Vendor = WmiReaderHelper.ReadValue<string>(result, Win32ComputerSystemProperties.Manufacturer.ToString());
					break;
				}
			}
			LogPollDetails(LoggingPhase.End, hostResult);
		}

		/// <summary>
		/// Converts the memory counters and then looks up the version of a service executable.
		/// Example: TotalVisibleMemorySize 8,388,608 KB and FreePhysicalMemory 2,097,152 KB give
		/// MemorySize 8,589,934,592 bytes, 6,442,450,944 bytes used, MemUsageMB 6144 and MemUsage
		/// 75. Avg, Max and Min all hold the same single sample.
		/// </summary>
		protected virtual void FillHostOperatingSystemInfo(WmiConnection cimv2Connection, Host hostResult)
		{
			LogPollDetails(LoggingPhase.Start);
			string systemDirectory = null;
			var query = WmiQueryBuilder.GetSelectQuery("Win32_OperatingSystem", Enum.GetNames(typeof(Win32OperatingSystemProperties)));
			var wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				while (result.Read())
				{
					// if HostName still empty read next name
					if (String.IsNullOrEmpty(hostResult.HostName))
					{
						hostResult.HostName = WmiReaderHelper.ReadValue<string>(result, Win32OperatingSystemProperties.CSName.ToString());
					}

					// The OS caption is stored in the host's product-name field.
					hostResult.VMwareProductName = WmiReaderHelper.ReadValue<string>(result, Win32OperatingSystemProperties.Caption.ToString()); // OS Name

					// Data is in KBytes - convert them to Bytes
					hostResult.MemorySize = (long)WmiReaderHelper.ReadValue<ulong>(result, Win32OperatingSystemProperties.TotalVisibleMemorySize.ToString()) * 1024;
					Int64 freeMemBytes = (long)WmiReaderHelper.ReadValue<ulong>(result, Win32OperatingSystemProperties.FreePhysicalMemory.ToString()) * 1024;
					Int64 memUsedBytes = hostResult.MemorySize - freeMemBytes;
					hostResult.MemUsageMB.Avg = hostResult.MemUsageMB.Max = hostResult.MemUsageMB.Min = (memUsedBytes / Math.Pow(1024, 2));

					Double usedMemPercent = (double)memUsedBytes / hostResult.MemorySize;
					hostResult.MemUsage.Avg = hostResult.MemUsage.Max = hostResult.MemUsage.Min = usedMemPercent * 100;
					systemDirectory = WmiReaderHelper.ReadValue<string>(result, Win32OperatingSystemProperties.SystemDirectory.ToString());
					break;
				}
			}
			LogPollDetails(LoggingPhase.OneTime, hostResult);

			// Without a system directory the file path for the version lookup cannot be built, so
			// the method ends early and skips its closing log entry.
			if (String.IsNullOrEmpty(systemDirectory))
			{
				return;
			}

			// now additionally locate the VMMS themselves.
			const string fileName = "vmms.exe";

			var newQuery = WmiQueryBuilder.GetSelectQuery("CIM_DataFile", Enum.GetNames(typeof(CIMDataFile)));
			// WQL string literals need backslashes and single quotes escaped. For example,
			// C:\Windows\system32 becomes C:\\Windows\\system32, and the condition below adds an
			// escaped separator and the file name, giving name =
			// 'C:\\Windows\\system32\\vmms.exe'.
			var escapedSystemDirectory = systemDirectory.Replace("\\", "\\\\").Replace("'", "\\'");
			WmiQueryBuilder.AddCondition(newQuery, String.Format("name = '{0}\\\\{1}'", escapedSystemDirectory, fileName), WmiQueryBuilder.WQLConditionType.Equal);
			var request = CreateWmiRequest(newQuery);
			using (IDataReader dataFileResult = Manager.Query(request, cimv2Connection))
			{
				while (dataFileResult.Read())
				{
					// The file's version becomes the host's product version. Only the first
					// matching row is read, and when no row matches the field is left unchanged.
					hostResult.VMwareProductVersion = WmiReaderHelper.ReadValue<string>(dataFileResult, CIMDataFile.Version.ToString());
					break;
				}
			}

			LogPollDetails(LoggingPhase.End, hostResult);
		}

		/// <summary>
		/// Each Win32_Processor row is one package. Clock speeds are summed and averaged, cores are
		/// summed, and the name of the last row read wins. Example: two packages at 2400 and 2401
		/// MHz with 8 cores each give CpuMhz 2400 (integer division of 4801 by 2), CpuCoreCount 16
		/// and CpuPkgCount 2. With no rows the count is 0, and CpuMhz is set to 0 instead of
		/// dividing.
		/// </summary>
		protected virtual void FillHostProcessorInfo(WmiConnection cimv2Connection, Host hostResult)
		{
			LogPollDetails(LoggingPhase.Start);
			var query = WmiQueryBuilder.GetSelectQuery("Win32_Processor", Enum.GetNames(typeof(Win32Processor)));
			var wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				string processorName = String.Empty;
				uint sumProcessorCurrentClockSpeed = 0;
				uint cpuCoreCount = 0;
				int processorCount = 0;
				while (result.Read())
				{
					processorName = WmiReaderHelper.ReadValue<string>(result, Win32Processor.Name.ToString());
					sumProcessorCurrentClockSpeed += WmiReaderHelper.ReadValue<uint>(result, Win32Processor.CurrentClockSpeed.ToString());
					cpuCoreCount += WmiReaderHelper.ReadValue<uint>(result, Win32Processor.NumberOfCores.ToString());
					processorCount++;
				}
				hostResult.ProcessorType = processorName;
				hostResult.CpuMhz = processorCount > 0 ? (int)sumProcessorCurrentClockSpeed / processorCount : 0; // avg clock speed 
				hostResult.CpuCoreCount = (int)cpuCoreCount;
				hostResult.CpuPkgCount = processorCount;
			}
			LogPollDetails(LoggingPhase.End, hostResult);
		}

		protected virtual void FillHostProcessorStatistics(WmiConnection cimv2Connection, Host hostResult)
		{
			LogPollDetails(LoggingPhase.Start);
			var query = WmiQueryBuilder.GetSelectQuery("Win32_PerfFormattedData_PerfOS_Processor", Enum.GetNames(typeof(Win32PerfFormattedDataPerfOSProcessor)));
			WmiQueryBuilder.AddCondition(query, "Name = '_Total'", WmiQueryBuilder.WQLConditionType.Equal); // filter the only record we need
			var wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				while (result.Read())
				{
					// The formatted counter is already a percentage for the sampling interval, so
					// it is stored unscaled in Avg, Max and Min alike.
					UInt64 cpuUsage = WmiReaderHelper.ReadValue<UInt64>(result, Win32PerfFormattedDataPerfOSProcessor.PercentProcessorTime.ToString());
					hostResult.CpuLoad.Avg = hostResult.CpuLoad.Max = hostResult.CpuLoad.Min = cpuUsage;
					break;
				}
			}
			LogPollDetails(LoggingPhase.End, hostResult);
		}

		/// <summary>
		/// Hyper-V counts as supported only when the feature row's Name equals "Hyper-V", compared
		/// ordinally and ignoring case.
		/// </summary>
		protected override bool IsHyperVSupported()
		{
			var query = WmiQueryBuilder.GetSelectQuery("Win32_ServerFeature", new [] { Win32ServerFeature.Name.ToString() });
			WmiQueryBuilder.AddCondition(query, "ID = 20", WmiQueryBuilder.WQLConditionType.Equal); // 20 is Hyper-V feature and filters the correct record we need
			var request = CreateWmiRequest(query);
			string serverFeatureName = GetWmiResult<string>(request, Win32ServerFeature.Name.ToString());
			return "Hyper-V".Equals(serverFeatureName, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// The inventory settings are validated before the try, so a validation failure is not
		/// caught here. Any exception while reading addresses marks the result unsupported and
		/// Failed, with error code 1 and the exception message.
		/// </summary>
		protected override InventoryResultBase DoInventory(InventorySettingsBase inventorySettings)
		{
			SettingsHelper.ValidateInventorySettings<HyperVInventorySettings>(inventorySettings);
			var inventoryResult = new HyperVInventoryResult();

			try
			{
				inventoryResult.IpAdresses = FilterVmIpAddress(GetVirtualMachinesIpAddresses(), IgnoredIpAddrRegex);
				inventoryResult.IsSupported = true;
				inventoryResult.Outcome = ResultState.Success;
			}
			catch (Exception ex)
			{
				inventoryResult.IsSupported = false;
				inventoryResult.Outcome = ResultState.Failed;
				inventoryResult.Error = new ResultError(1u, ex.Message);
			}
			return inventoryResult;
		}

		// Filters IP addresses by common defined rules and by user defined regex in the config file.
		private static IEnumerable<string> FilterVmIpAddress(IEnumerable<string> ipAddresses, string ignoredIpRegexString)
		{
			Regex ignoredIpRegex = null;
			if (!String.IsNullOrEmpty(ignoredIpRegexString))
			{
				try
				{
					ignoredIpRegex = new Regex(ignoredIpRegexString);
				}
				catch (Exception ex)
				{
					log.Error(String.Format("Invalid IgnoredIpAddrRegex in config: {0}", ignoredIpRegexString), ex);
				}
			}

			if (ignoredIpRegex != null)
			{
				return ipAddresses.Where(item => !String.IsNullOrEmpty(item) && !ignoredIpRegex.IsMatch(item));
			}
			else
			{
				return ipAddresses;
			}
		}

		/// <summary>
		/// Creates PollerResultBase instance.
		/// </summary>
		/// <returns>Returns instance of HyperVPollerResult.</returns>
		protected override PollerResultBase CreateResultInstance()
		{
			return new HyperVPollerResult();
		}

		/// <summary>
		/// Sums the Win32_PerfFormattedData_Tcpip_NetworkInterface rows, one per interface, into
		/// host rates in KB/s. Each row adds to Avg, Max and Min alike, so the three stay equal,
		/// and any values already in them are added to. The method then sums the speed of connected
		/// physical adapters into NetworkCapacityKbps.
		/// </summary>
		protected virtual void FillHostNetworkStatistics(WmiConnection cimv2Connection, Host hostResult)
		{
			LogPollDetails(LoggingPhase.Start);
			var query = WmiQueryBuilder.GetSelectQuery("Win32_PerfFormattedData_Tcpip_NetworkInterface", Enum.GetNames(typeof(Win32PerfFormattedDataTcpipNetworkInterface)));
			var wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				while (result.Read())
				{
					//convert bytes to kbyte tranfer
					Double value = WmiReaderHelper.ReadValue<UInt64>(result, Win32PerfFormattedDataTcpipNetworkInterface.BytesTotalPersec.ToString());
					// Dividing by 1024 turns bytes per second into KB per second; for example,
					// 2,048,000 B/s adds 2000.
					value /= 1024;
					hostResult.NetworkUsageRate.Avg += value;
					hostResult.NetworkUsageRate.Max += value;
					hostResult.NetworkUsageRate.Min += value;

					value = WmiReaderHelper.ReadValue<UInt64>(result, Win32PerfFormattedDataTcpipNetworkInterface.BytesSentPersec.ToString());
					value /= 1024;
					hostResult.NetworkTransmitRate.Avg += value;
					hostResult.NetworkTransmitRate.Max += value;
					hostResult.NetworkTransmitRate.Min += value;

					value = WmiReaderHelper.ReadValue<UInt64>(result, Win32PerfFormattedDataTcpipNetworkInterface.BytesReceivedPersec.ToString());
					value /= 1024;
					hostResult.NetworkReceiveRate.Avg += value;
					hostResult.NetworkReceiveRate.Max += value;
					hostResult.NetworkReceiveRate.Min += value;
				}
			}
			LogPollDetails(LoggingPhase.OneTime, "query for Win32_PerfFormattedData_Tcpip_NetworkInterface finished", hostResult);

			// Host Maximum Bandwidth =  SUM BAND in Bps from -> "Win32_NetworkAdapter  where PhysicalAdapter=true and NetEnabled=true and NetConnectionStatus=2"
			query = WmiQueryBuilder.GetSelectQuery("Win32_NetworkAdapter ", new [] { Win32NetworkAdapter.Speed.ToString() });
			WmiQueryBuilder.AddCondition(query, "PhysicalAdapter=true and NetEnabled=true and NetConnectionStatus=2", WmiQueryBuilder.WQLConditionType.Equal);
			wmiRequest = CreateWmiRequest(query);
			using (var result = Manager.Query(wmiRequest, cimv2Connection))
			{
				while (result.Read())
				{
					//convert bits to kbit tranfer
					UInt64 capacity = WmiReaderHelper.ReadNullableValue<UInt64>(result, Win32NetworkAdapter.Speed.ToString());
					// Speed is in bits per second. Dividing by 1024 and truncating to int gives
					// kbit/s, so 1,000,000,000 adds 976,562.
					hostResult.NetworkCapacityKbps = hostResult.NetworkCapacityKbps + (int)(capacity/1024);
				}
				// Utilization is left unset when no connected physical adapter reports a speed,
				// which avoids dividing by zero. The usage rate is in KB/s and the capacity in
				// kbit/s, so the rate is taken times 8.
				if (hostResult.NetworkCapacityKbps > 0)
				{
					// Network utilization
					hostResult.NetworkUtilization.Avg = ((hostResult.NetworkUsageRate.Avg * 8 / hostResult.NetworkCapacityKbps) * 100);
					// Max and Min follow the same formula as Avg; since the summed rates are
					// equal, so are the three results. Example: with 976,562 kbit/s capacity, a
					// usage rate of 12,207 KB/s times 8 is 97,656 kbit/s, which gives 10 percent.
					hostResult.NetworkUtilization.Max = ((hostResult.NetworkUsageRate.Max * 8 / hostResult.NetworkCapacityKbps) * 100);
					hostResult.NetworkUtilization.Min = ((hostResult.NetworkUsageRate.Min * 8 / hostResult.NetworkCapacityKbps) * 100);
				}
				LogPollDetails(LoggingPhase.End, hostResult);
			}
		}

		/// <summary>
		/// Fills host and virtual machines info.
		/// Creates VirtualMachine instances in the <paramref name="hyperVPollerResult"/>.VirtualMachines array list
		/// and fills it with all attributes except statistics.
		/// </summary>
		/// <param name="hyperVPollerResult">Instance of HyperVPollerResult that contains Host and VirtualMachines array list to be filled.</param>
		protected virtual void FillHostAndVirtualMachinesInfo(HyperVPollerResult hyperVPollerResult)
		{
			// Opens a second connection, to root\virtualization, apart from the cimv2 one, and
			// disposes it before returning. The first management service instance found is used
			// for every GetSummaryInformation call. The setting-data paths are fetched once for
			// all VMs, and one in-parameter object is reused for each VM with its fields
			// overwritten each time. The finally block writes the end log entry on every exit,
			// including the early Failed returns.
			LogPollDetails(LoggingPhase.Start);
			try
			{
				var query = WmiQueryBuilder.GetSelectQuery("Msvm_ComputerSystem", Enum.GetNames(typeof(MsvmComputerSystem)));
				var wmiRequest = CreateWmiRequest(query);
				// The same request object serves for OpenConnection and for the
				// Msvm_ComputerSystem query in the using below, so the namespace must be set
				// before both.
				wmiRequest.RootNamespace = @"root\virtualization";

				using (var virtualization = Manager.OpenConnection(wmiRequest))
				{
					LogPollDetails(LoggingPhase.OneTime, "Connected to virtualization namespace");

					// get the service
					var vmsManagementServiceClassPath = new ManagementPath("Msvm_VirtualSystemManagementService");
					var vmsManagementServiceClass = new ManagementClass(virtualization.Scope, vmsManagementServiceClassPath, null);
					ManagementObject vmsManagementService;
					using (vmsManagementServiceClass)
					using (var vmsManagementServiceInstances = vmsManagementServiceClass.GetInstances())
					{
						// Only the first instance is taken; with none, the else branch below marks
						// the poll Failed. The selected instance is kept for the per-VM calls and
						// is disposed by the using that follows.
						vmsManagementService = vmsManagementServiceInstances.Cast<ManagementObject>().FirstOrDefault();
					}
					bool hostAttributesLoaded = false;
					if (vmsManagementService != null)
					{
						using (vmsManagementService)
						using (var inParams = vmsManagementService.GetMethodParameters("GetSummaryInformation"))
						using (var result = Manager.Query(wmiRequest, virtualization))
						{
							// retrieve service settings for each VM.
							// it is equal to "GetVirtualSystemSettingData" WMI method.

							var vmSettingDataDict = GetVirtualSystemSettingData(virtualization);

							while (result.Read())
							{
								// Msvm_ComputerSystem MEO has two types of instances. Value of name == elementName belongs to the host.
								// Other instances belong to VMs. On 2008 host has healthstate = Critical, OK on 2008R2.
								var vmGuid = WmiReaderHelper.ReadNullableValue<string>(result, MsvmComputerSystem.Name.ToString());
								var vmName = WmiReaderHelper.ReadNullableValue<string>(result, MsvmComputerSystem.ElementName.ToString());

								// Rows without a name or display name cannot be told apart as host
								// or VM, so they are skipped entirely.
								if (String.IsNullOrEmpty(vmGuid) || String.IsNullOrEmpty(vmName))
								{
									continue;
								}

								var healthState = WmiReaderHelper.ReadValue<ushort>(result, MsvmComputerSystem.HealthState.ToString());
								// Only the first operational status element feeds
								// DetermineManagedStatus, while GetVmPowerState receives the whole
								// array.
								var operationalStatus = (ushort[])result[MsvmComputerSystem.OperationalStatus.ToString()];

								// host VM
								if (String.Compare(vmGuid, vmName, StringComparison.OrdinalIgnoreCase) == 0)
								{
									// The first row whose name equals its display name sets the
									// host status. Any later such row is logged and dropped rather
									// than added as a VM.
									if (!hostAttributesLoaded)
									{
										hostAttributesLoaded = true;
										// host instance
										hyperVPollerResult.HyperVHost.ManagedStatus = HyperVPollerHelper.DetermineManagedStatus(healthState, operationalStatus[0]);
										
										LogPollDetails(LoggingPhase.OneTime, "Host found");
									}
									else
									{
										log.WarnFormat("More records where 'name == elementName' found. VM with name = '{0}' is skipped.", vmGuid);
									}
									continue;
								}

								// VM instance
								VirtualMachine currentVm = new VirtualMachine
																{
																	ManagedObjectID = WmiReaderHelper.ReadValue<string>(result, MsvmComputerSystem.Name.ToString()),
																	Name = WmiReaderHelper.ReadValue<string>(result, MsvmComputerSystem.ElementName.ToString()),
																	PowerState = new VirtualMachineState(),
																	GuestState = new GuestState(),
																	ManagedStatus = HyperVPollerHelper.DetermineManagedStatus(healthState, operationalStatus[0]),
																};

								Guid vmUuid;
								// ManagedObjectID keeps the raw name string. UUID is set only when
								// that string parses as a GUID; otherwise it keeps its default.
								if (Guid.TryParse(currentVm.ManagedObjectID, out vmUuid))
								{
									currentVm.UUID = vmUuid;
								}

								var enabledState = WmiReaderHelper.ReadValue<ushort>(result, MsvmComputerSystem.EnabledState.ToString());
								currentVm.PowerState.StateType = HyperVPollerHelper.GetVmPowerState(enabledState, operationalStatus);
								// The guest is Running only when the enabled state equals the
								// Enabled value; every other state gives Inactive.
								currentVm.GuestState.StateType = (enabledState == (ushort)VirtualMachineState.DevicesStateType.Enabled) ?
									GuestStateType.Running : GuestStateType.Inactive;

								// Summary Information is not valid when the state is VirtualMachineState.DevicesStateType.Invalid
								if (enabledState != (ushort)VirtualMachineState.DevicesStateType.Invalid)
								{
									// Summary data feeds the CPU and memory figures and reads the
									// host's CpuCoreCount and CpuMhz, so the processor step must
									// run before this method.
									FillVmSummaryInformation(vmsManagementService, inParams, vmSettingDataDict, hyperVPollerResult.HyperVHost, currentVm);
								}

								hyperVPollerResult.VirtualMachines.Add(currentVm);
								LogPollDetails(LoggingPhase.OneTime, String.Format("VM added - {0}", currentVm.ManagedObjectID), currentVm);

							}
						}

						// Checked after the loop so every row has been seen. Without a host row
						// the poll fails even if VMs were read, and the exchange-item and MAC
						// steps are skipped.
						if (!hostAttributesLoaded)
						{
							log.DebugFormat("Host instance was not found in MsvmComputerSystem collection for Host: {0}", hyperVPollerResult.HyperVHost.IPAddress);
							hyperVPollerResult.Outcome = ResultState.Failed;
							hyperVPollerResult.Error = new ResultError { ErrorMessage = Resources.VIMLIBCODE_PF0_1 };
							return;
						}
						// Both follow-up passes match rows to VMs by ManagedObjectID, so they run
						// only after the list is complete and are skipped when it is empty.
						if (hyperVPollerResult.VirtualMachines.Count > 0)
						{
							FillVmExchangeItems(virtualization, hyperVPollerResult.VirtualMachines);
							FillVmMacAddresses(virtualization, hyperVPollerResult.VirtualMachines);
						}
					}
					else
					{
						log.DebugFormat("Cannot get Msvm_VirtualSystemManagementService for Host: {0}", hyperVPollerResult.HyperVHost.IPAddress);
						hyperVPollerResult.Outcome = ResultState.Failed;
						hyperVPollerResult.Error = new ResultError { ErrorMessage = Resources.VIMLIBCODE_PF0_2 };
						return;
					}
				}
			}
			finally
			{
				LogPollDetails(LoggingPhase.End, hyperVPollerResult);
			}
		}

		/// <summary>
		/// From the virtualization WMI namespace Msvm_KvpExchangeComponent fills following properties of VirtualMachine instances:
		/// GuestDnsName, GuestName, IPAddresses and IPAddress.
		/// </summary>
		/// <param name="virtualizationConnection"><see cref=" WmiConnection "/> to virtualization WMI namespace </param>
		/// <param name="vmResultList">List of <see cref="VirtualMachine"/> to be filled.</param>
		protected virtual void FillVmExchangeItems(WmiConnection virtualizationConnection, IEnumerable<VirtualMachine> vmResultList)
		{
			// Fills guest names and addresses for VMs already in the list. Every exception here,
			// including a failed query, is logged at debug level and swallowed, so a poll can
			// still succeed without guest data.
			try
			{
				LogPollDetails(LoggingPhase.Start);
				var query = WmiQueryBuilder.GetSelectQuery("Msvm_KvpExchangeComponent", Enum.GetNames(typeof(MsvmKvpExchangeComponent)));
				var wmiRequest = CreateWmiRequest(query);
				wmiRequest.RootNamespace = @"root\virtualization";

				using (var result = Manager.Query(wmiRequest, virtualizationConnection))
				{
					while (result.Read())
					{
						var vmGuid = result[MsvmKvpExchangeComponent.SystemName.ToString()] as string;
						var guestIntrinsicExchangeItems = result[MsvmKvpExchangeComponent.GuestIntrinsicExchangeItems.ToString()] as string[];

						if (!String.IsNullOrEmpty(vmGuid) && guestIntrinsicExchangeItems != null && guestIntrinsicExchangeItems.Length > 0)
						{
							// Rows are matched to VMs by ManagedObjectID, ignoring case. A row
							// whose SystemName matches no VM is ignored.
							var vm = vmResultList.FirstOrDefault(item => item.ManagedObjectID.Equals(vmGuid, StringComparison.OrdinalIgnoreCase));

							if (vm != null)
							{
								var guestIntrinsicExchangeItemsDict = ParseGuestIntrinsicExchangeItems(
									guestIntrinsicExchangeItems,
									Enum.GetNames(typeof(GuestIntrinsicExchangeItems)));

								// When a key is absent, the VM's current value is passed as the
								// default, so existing names survive. The as string cast yields
								// null if the stored value is not a string.
								vm.GuestDnsName = guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.FullyQualifiedDomainName.ToString(), vm.GuestDnsName) as string;
								vm.GuestName = guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.OSName.ToString(), vm.GuestName) as string;

								IEnumerable<IPAddressStorage> ipAddressList = ParseGuestIPAddresses(
									guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.NetworkAddressIPv4.ToString(), string.Empty) as string,
									guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.NetworkAddressIPv6.ToString(), string.Empty) as string
								);
								// Only entries with a typed address go into IPAddresses. Entries
								// whose typed form is null are dropped from this list but still
								// reach ChooseBestAddress below.
								vm.IPAddresses = ipAddressList
									.Where(ip => ip.IPAddressTyped != null)
									.Select(ip => ip.IPAddressAsString)
									.ToList();
								if (ipAddressList.Any())
								{
									// The ignore pattern from configuration is passed along with
									// every parsed entry. The main address is set only when at
									// least one entry exists, so a VM with none keeps its earlier
									// value.
									vm.IPAddress = IPAddressStorage.ChooseBestAddress(ipAddressList, IgnoredIpAddrRegex).IPAddressAsString;
								}

								LogPollDetails(LoggingPhase.OneTime, "Exchange items retrieved", vm);
							}
						}
						else
						{
							// Also reached when the row has a name but no exchange items.
							log.DebugFormat("No GuestIntrinsicExchangeItems found for VM {0}.", vmGuid);
						}
					}
				}
				LogPollDetails(LoggingPhase.End);
			}
			catch (Exception ex)
			{
				log.Debug("Error getting Msvm_KvpExchangeComponent query.", ex);
			}
		}

		/// <summary>
		/// Gets dictionary of VirtualSystemSettingData for each VM from Msvm_VirtualSystemSettingData(where SettingType = 3) method.
		/// </summary>
		/// <param name="virtualizationConnection"><see cref="WmiConnection"/> to virtualization WMI namespace.</param>
		/// <returns>
		/// Returns Dictionary<string, string>, where the key as first parameter is VmGuid and the value as second
		/// parameter is <see cref="ManagementPath.Path"/> in the format:
		/// "\\ServerName\root\virtualization:Msvm_VirtualSystemSettingData.InstanceID=GUID".
		/// </returns>
		protected virtual IDictionary<string, string> GetVirtualSystemSettingData(WmiConnection virtualizationConnection)
		{
			// Keys are VM GUIDs taken from SystemName. When two rows share a GUID, the later row's
			// path overwrites the earlier one. Rows with an empty GUID are left out.
			var result = new Dictionary<string, string>();
			var query = WmiQueryBuilder.GetSelectQuery("Msvm_VirtualSystemSettingData", Enum.GetNames(typeof(MsvmVirtualSystemSettingData)));
			WmiQueryBuilder.AddCondition(query, "SettingType = 3", WmiQueryBuilder.WQLConditionType.Equal);

			var wmiRequest = CreateWmiRequest(query);
			wmiRequest.RootNamespace = @"root\virtualization";

			using (var virtualSystemSettingDataResult = Manager.Query(wmiRequest, virtualizationConnection))
			{
				while (virtualSystemSettingDataResult.Read())
				{
					var vmGuid = WmiReaderHelper.ReadNullableValue<string>(virtualSystemSettingDataResult, MsvmVirtualSystemSettingData.SystemName.ToString());
					var instanceId = WmiReaderHelper.ReadNullableValue<string>(virtualSystemSettingDataResult, MsvmVirtualSystemSettingData.InstanceID.ToString());
					// The path combines the request's target computer, the virtualization
					// namespace and the instance id, giving the form shown in the summary. It is
					// later passed as SettingData to GetSummaryInformation.
					var path = new ManagementPath
					{
						Server = wmiRequest.TargetComputer,
						NamespacePath = wmiRequest.RootNamespace,
						RelativePath = String.Format("Msvm_VirtualSystemSettingData.InstanceID=\"{0}\"", instanceId)
					};
					if (!String.IsNullOrEmpty(vmGuid) && !String.IsNullOrEmpty(path.Path))
					{
						result[vmGuid] = path.Path;
					}
				}
			}
			return result;
		}

		internal static IEnumerable<IPAddressStorage> ParseGuestIPAddresses(string ipv4Addresses, string ipv6Addresses)
		{
			char[] delimiter = { ';' };
			List<IPAddressStorage> ipAddressList = new List<IPAddressStorage>();
			if (!string.IsNullOrEmpty(ipv4Addresses))
			{
				var splittedIpAddresses = ipv4Addresses.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
				ipAddressList.AddRange(splittedIpAddresses.Select(IPAddressStorage.ParseIPAddress));
			}

			if (!string.IsNullOrEmpty(ipv6Addresses))
			{
				var splittedIpAddresses = ipv6Addresses.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
				ipAddressList.AddRange(splittedIpAddresses.Select(IPAddressStorage.ParseIPAddress));
			}
			return ipAddressList;
		}

		protected void FillVmMacAddresses(WmiConnection virtualizationConnection, IEnumerable<VirtualMachine> vmResultList)
		{
			LogPollDetails(LoggingPhase.Start);
			// Shared by both NIC queries. It ignores rows missing an id or address, derives the VM
			// GUID from the NIC InstanceID through HyperVPollerHelper, and appends the address to
			// the first VM whose ManagedObjectID matches, ignoring case. Addresses are appended
			// without checking for repeats, and a NIC with no matching VM is dropped.
			Action<string, string> addMacAddressToVmObject = (instanceID, macAddress) =>
			{
				if (!string.IsNullOrEmpty(instanceID) && !string.IsNullOrEmpty(macAddress))
				{
					var vmGuid = HyperVPollerHelper.ParseVmGuidFromNicInstanceID(instanceID);
					var vm = vmResultList.FirstOrDefault(item => item.ManagedObjectID.Equals(vmGuid, StringComparison.OrdinalIgnoreCase));
					if (vm != null)
					{
						vm.MACAddresses.Add(macAddress);
					}
				}
			};

			// Emulated NIC
			var query = WmiQueryBuilder.GetSelectQuery("Msvm_EmulatedEthernetPortSettingData", Enum.GetNames(typeof(MsvmEmulatedEthernetPortSettingData)));
			WmiQueryBuilder.AddCondition(query, "Address != null", WmiQueryBuilder.WQLConditionType.Equal);
			var wmiRequest = CreateWmiRequest(query);
			wmiRequest.RootNamespace = @"root\virtualization";

			using (var resultNic = Manager.Query(wmiRequest, virtualizationConnection))
			{
				while (resultNic.Read())
				{
					string instanceId = resultNic["InstanceID"] as string;
					string addr = resultNic["Address"] as string;
					addMacAddressToVmObject(instanceId, addr);
				}
			}
			LogPollDetails(LoggingPhase.OneTime, "Msvm_EmulatedEthernetPortSettingData finished");

			// Synthetic NIC
			query = WmiQueryBuilder.GetSelectQuery("Msvm_SyntheticEthernetPortSettingData", Enum.GetNames(typeof(MsvmSyntheticEthernetPortSettingData)));
			WmiQueryBuilder.AddCondition(query, "Address != null", WmiQueryBuilder.WQLConditionType.Equal);
			// The request is reused with only its query swapped, so the root\virtualization
			// namespace set above still applies.
			wmiRequest.ObjectQuery = query;
			using (var resultNicSyn = Manager.Query(wmiRequest, virtualizationConnection))
			{
				while (resultNicSyn.Read())
				{
					string instanceId = resultNicSyn["InstanceID"] as string;
					string addr = resultNicSyn["Address"] as string;
					addMacAddressToVmObject(instanceId, addr);
				}
			}

			LogPollDetails(LoggingPhase.End);
		}

		/// <summary>
		/// Fills VirtualMachine network statistics per second values from Win32_PerfFormattedData_NvspNicStats_HyperVVirtualNetworkAdapter.
		/// </summary>
		/// <param name="cimv2Connection"><see cref="WmiConnection"/> to cimv2 WMI namespace</param>
		/// <param name="virtualMachines">List of <see cref="VirtualMachine"/> to be filled.</param>
		protected virtual void FillVirtualMachinesStatistics(WmiConnection cimv2Connection, IEnumerable<VirtualMachine> virtualMachines)
		{
			LogPollDetails(LoggingPhase.Start);

			var query = WmiQueryBuilder.GetSelectQuery("Win32_PerfFormattedData_NvspNicStats_HyperVVirtualNetworkAdapter", Enum.GetNames(typeof(Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter)));
			var wmiRequest = CreateWmiRequest(query);

			using (var vmResourceProps = Manager.Query(wmiRequest, cimv2Connection))
			{
				// Copies the four needed columns of each adapter row into a dictionary while the
				// reader is open. FillVmNetworkStatistics then works on plain values and can be
				// called without a WMI reader.
				var vmPerfData = new List<Dictionary<string, object>>();
				while (vmResourceProps.Read())
				{
					vmPerfData.Add(new Dictionary<string, object>
					{
						{ Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.Name.ToString(), vmResourceProps[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.Name.ToString()]},
						{ Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesPersec.ToString(), vmResourceProps[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesPersec.ToString()]},
						{ Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesReceivedPersec.ToString(), vmResourceProps[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesReceivedPersec.ToString()]},
						{ Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesSentPersec.ToString(), vmResourceProps[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesSentPersec.ToString()]}
					});
				}

				FillVmNetworkStatistics(vmPerfData, virtualMachines);
			}
			LogPollDetails(LoggingPhase.End);
		}

		/// <summary>
		/// Gets list of IP addresses of virtual machines.
		/// </summary>
		/// <returns>Returns IEnumerable<string> as list of IP addresses filled from virtualization WMI namespace Msvm_KvpExchangeComponent.</returns>
		protected virtual IEnumerable<string> GetVirtualMachinesIpAddresses()
		{
			// Opens and disposes its own virtualization connection, since inventory runs apart
			// from DoPoll. Addresses from all VMs are merged into one flat list without tying them
			// to a VM, and only entries with a typed address are kept.
			var res = new List<string>();
			var query = WmiQueryBuilder.GetSelectQuery("Msvm_KvpExchangeComponent", new [] { MsvmKvpExchangeComponent.GuestIntrinsicExchangeItems.ToString() });
			var wmiRequest = CreateWmiRequest(query);
			wmiRequest.RootNamespace = @"root\virtualization";
			using (var connection = Manager.OpenConnection(wmiRequest))
			using (var vmResourceProps = Manager.Query(wmiRequest, connection))
			{
				while (vmResourceProps.Read())
				{
					var guestIntrinsicExchangeItems = vmResourceProps[MsvmKvpExchangeComponent.GuestIntrinsicExchangeItems.ToString()] as string[];
					if (guestIntrinsicExchangeItems != null && guestIntrinsicExchangeItems.Length > 0)
					{
						var guestIntrinsicExchangeItemsDict = ParseGuestIntrinsicExchangeItems(guestIntrinsicExchangeItems, new [] { GuestIntrinsicExchangeItems.NetworkAddressIPv4.ToString(), GuestIntrinsicExchangeItems.NetworkAddressIPv6.ToString() });
						IEnumerable<IPAddressStorage> ipAddressList = ParseGuestIPAddresses(
							guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.NetworkAddressIPv4.ToString(), string.Empty) as string,
							guestIntrinsicExchangeItemsDict.GetValueOrDefault(GuestIntrinsicExchangeItems.NetworkAddressIPv6.ToString(), string.Empty) as string
						);
						res.AddRange(ipAddressList.Where(ip => ip.IPAddressTyped != null).Select(ip => ip.IPAddressAsString));
					}
				}
			}
			return res;
		}

		/// <summary>
		/// Parses guest intrinsic exchange items into dictionary based on the properties to parse.
		/// </summary>
		/// <param name="guestIntrinsicExchangeItems">Guest intrinsic exchange items.</param>
		/// <param name="propertiesToParse">Properties to parse.</param>
		/// <returns>
		/// Returns dictionary with the pair [found names, values] for each, where name is a string
		/// and value can be either a string or a list of strings.
		/// </returns>
		/// <example>
		/// <code>
		/// var guestIntrinsicExchangeItemsDict = ParseGuestIntrinsicExchangeItems(
		/// guestIntrinsicExchangeItems,
		/// new[] { GuestIntrinsicExchangeItems.NetworkAddressIPv4.ToString(), GuestIntrinsicExchangeItems.NetworkAddressIPv6.ToString() }
		/// );
		/// </code>
		/// </example>
		internal static IDictionary<string, object> ParseGuestIntrinsicExchangeItems(IEnumerable<string> guestIntrinsicExchangeItems, IEnumerable<string> propertiesToParse)
		{
			// Each exchange item is an XML INSTANCE with a Name property and a Data property. For
			// each item, the first still-wanted name that equals its Name value is recorded with
			// its Data text and removed from the wanted list. Each item therefore yields at most
			// one entry, and only the first item with a given name counts. Example: items for
			// OSName and NetworkAddressIPv4, asked only for NetworkAddressIPv4, give one entry.
			// Parsing stops once every wanted name is found.
			Dictionary<string, object> ret = new Dictionary<string, object>();
			List<string> listToParse = new List<string>(propertiesToParse);
			foreach (var guestIntrinsicExchangeItem in guestIntrinsicExchangeItems)
			{
				if (listToParse.Count == 0)
					break;
				// DTD processing is ignored and no resolver is set, so reading the guest-supplied
				// XML does not pull in external content.
				var xmlDoc = new XPathDocument(XmlReader.Create(new System.IO.StringReader(guestIntrinsicExchangeItem), new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }));
				XPathNavigator xPathNav = xmlDoc.CreateNavigator();
				for (int i = 0; i < listToParse.Count; ++i)
				{
					var valueNode = xPathNav.SelectSingleNode(String.Format("/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child::text() = '{0}']", listToParse[i]));
					if (valueNode != null)
					{
						// The path starts from the document root, so it finds the Data property of
						// the same item. An item with no Data text stores null for the name.
						valueNode = valueNode.SelectSingleNode(@"/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child::text()");
						ret[listToParse[i]] = valueNode != null ? valueNode.Value : null;
						// Removing the name shrinks the list under the loop index, which is why
						// the loop breaks right away instead of continuing.
						listToParse.RemoveAt(i);
						break;
					}
				}
			}
			return ret;
		}

		internal void FillVmSummaryInformation(
			ManagementObject virtualSystemService,
			ManagementBaseObject inParams,
			IDictionary<string, string> vmSettingData,
			Host host,
			VirtualMachine vmResult)
		{
			// VMs without a setting-data path are skipped with a debug entry, and their CPU and
			// memory figures stay at their defaults.
			if (!vmSettingData.ContainsKey(vmResult.ManagedObjectID))
			{
				log.DebugFormat("Cannot get VirtualSystemSettingData for {0}", vmResult.ManagedObjectID);
				return;
			}
			LogPollDetails(LoggingPhase.Start);

			VirtualSystemSettingData[] queryValues = (VirtualSystemSettingData[])Enum.GetValues(typeof(VirtualSystemSettingData));

			inParams["SettingData"] = new[] { vmSettingData[vmResult.ManagedObjectID] };
			// Every value of VirtualSystemSettingData is requested, so the same enum drives both
			// the request and the loop that reads the answers.
			inParams["RequestedInformation"] = queryValues;
			using (var outParams = virtualSystemService.InvokeMethod("GetSummaryInformation", inParams, null))
			{
				// A ReturnValue of 0 is the WMI method success code; a null result or any other
				// code is only logged.
				if (outParams != null && Convert.ToUInt32(outParams["ReturnValue"]) == 0)
				{
					log.Debug("Summary information was retrieved successfully.");
					var summaryInformation = (ManagementBaseObject[])outParams["SummaryInformation"];
					// this var will be used to calculate MemoryUsageMB
					double? memoryUsage = default(double?);
					foreach (var si in summaryInformation)
					{

						foreach (VirtualSystemSettingData requested in queryValues)
						{
							// A requested field that the returned object does not carry, or
							// carries as null, is skipped, so each field updates the VM only when
							// present.
							bool propertyExists = si.Properties.Cast<PropertyData>().Any(item => String.Compare(item.Name, requested.ToString(), StringComparison.OrdinalIgnoreCase) == 0);
							if (!propertyExists || si[requested.ToString()] == null)
							{
								continue;
							}
							switch (requested)
							{
								case VirtualSystemSettingData.ElementName:
									continue;
								/*
								 * ProcessorLoad - The average processor load as a percentage since the virtual system was started. 
								 * The returned value is a simple (non-weighted) average of the processor load of the processors allocated to the virtual system.
								 */
								case VirtualSystemSettingData.ProcessorLoad:
								{
									UInt16 processorLoad = (UInt16)si[requested.ToString()];
									vmResult.CpuUsage.Avg = vmResult.CpuUsage.Max = vmResult.CpuUsage.Min = processorLoad;
									// CPU MHz in use is total host capacity times the load.
									// Example: 16 cores at 2400 MHz with a load of 25 give 16 ×
									// 2400 × 0.25 = 9600 MHz, and CPUShares receives that value
									// rounded to an int. A null core count gives 0.
									double cpuMhzUsed = ((host.CpuCoreCount ?? 0) *
																	 host.CpuMhz *
																	 (processorLoad / 100.0));
									vmResult.CpuUsageMHz.Avg = vmResult.CpuUsageMHz.Max = vmResult.CpuUsageMHz.Min = cpuMhzUsed;
									vmResult.CPUShares = (int) Math.Round(cpuMhzUsed);
								}
								break;
								case VirtualSystemSettingData.MemoryUsage:
								{
									UInt64 memoryUsed = (UInt64)si[requested.ToString()];
									// Memory usage is in MBytes => need to convert it to bytes
									vmResult.MemoryConfigured = (long?)memoryUsed * 1024L * 1024L;
									vmResult.MemoryShares = (long)memoryUsed;
								}
								break;
								case VirtualSystemSettingData.MemoryAvailable:
									// invalid values
									Int32 value = (Int32)si[requested.ToString()];
									// Only values strictly between the short range limits are
									// used; anything outside leaves memory usage unset. The stored
									// value is 100 minus the available percentage, so 30 available
									// gives 70.
									if (short.MinValue < value && value < short.MaxValue)
									{
										memoryUsage = 100 - value;	// we need to set "using" memory value but from WMI we can get only "free" memory value
										vmResult.MemoryUsage.Avg = vmResult.MemoryUsage.Max = vmResult.MemoryUsage.Min = (double) memoryUsage;
									}
									break;
							}
						}
					}

					// Computed after the loop, so both inputs are known no matter which order they
					// arrived in. Example: 4,294,967,296 bytes at 70 percent gives 2867.2 MB.
					if (memoryUsage.HasValue && vmResult.MemoryConfigured.HasValue)
					{
						vmResult.MemoryUsageMB.Avg = vmResult.MemoryUsageMB.Max = vmResult.MemoryUsageMB.Min = (((vmResult.MemoryConfigured.Value * memoryUsage.Value) / 100) / 1024) / 1024;
					}
				}
				else
				{
					log.Debug("Failed to retrieve virtual system summary information");
				}
			}
			LogPollDetails(LoggingPhase.End);
		
		}

		internal void FillVmNetworkStatistics(ICollection<Dictionary<string, object>> vmStatistics, IEnumerable<VirtualMachine> virtualMachines)
		{
			// Each adapter row is tied to a VM by the text after the last underscore of its name,
			// once any "--" suffix is cut off. For the name in the comment below, the cut leaves
			// _47e28478-8d4d-4b35-a3a8-b573c099bd16, and the id is the GUID after the underscore.
			// Rates from several adapters of one VM are added together, each divided by 1024 to
			// give KB/s, and Avg, Min and Max receive the same sums.
			LogPollDetails(LoggingPhase.Start, vmStatistics);

			foreach (var adapterStatistics in vmStatistics)
			{
				var networkAdapterName = adapterStatistics[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.Name.ToString()] as string;
				if (networkAdapterName != null)
				{
					//Hyper-V 2.0 - remove the second part added to VM's network adapter. E.g. _47e28478-8d4d-4b35-a3a8-b573c099bd16--3CC35B5345D9/600 (/600 means 600GB DVD)
					networkAdapterName = networkAdapterName.Split(new[] { @"--" }, StringSplitOptions.None)[0];

					var separator = networkAdapterName.LastIndexOf(@"_", StringComparison.Ordinal);
					// A name without an underscore is logged; a name whose id matches no VM is
					// passed over without a log entry.
					if (separator > -1 && separator < networkAdapterName.Length)
					{
						string vmId = networkAdapterName.Substring(separator + 1);
						var currentVm = virtualMachines.FirstOrDefault(item => String.Compare(item.ManagedObjectID, vmId, StringComparison.OrdinalIgnoreCase) == 0);
						if (currentVm != null)
						{
							// Network usage
							// in bytes - we need to get info in KBytes
							double value = ((UInt64)adapterStatistics[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesPersec.ToString()]) / 1024d;
							currentVm.NetworkUsageRate.Avg = currentVm.NetworkUsageRate.Avg + value;
							currentVm.NetworkUsageRate.Min = currentVm.NetworkUsageRate.Min + value;
							currentVm.NetworkUsageRate.Max = currentVm.NetworkUsageRate.Max + value;

							// Network Receive
							// in bytes - we need to get info in KBytes
							value = ((UInt64)adapterStatistics[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesReceivedPersec.ToString()]) / 1024d;
							currentVm.NetworkReceiveRate.Avg = currentVm.NetworkReceiveRate.Avg + value;
							currentVm.NetworkReceiveRate.Min = currentVm.NetworkReceiveRate.Min + value;
							currentVm.NetworkReceiveRate.Max = currentVm.NetworkReceiveRate.Max + value;

							// Network Transmit
							// in bytes - we need to get info in KBytes
							value = ((UInt64)adapterStatistics[Win32PerfFormattedDataNvspNicStatsHyperVVirtualNetworkAdapter.BytesSentPersec.ToString()]) / 1024d;
							currentVm.NetworkTransmitRate.Avg = currentVm.NetworkTransmitRate.Avg + value;
							currentVm.NetworkTransmitRate.Min = currentVm.NetworkTransmitRate.Min + value;
							currentVm.NetworkTransmitRate.Max = currentVm.NetworkTransmitRate.Max + value;

							LogPollDetails(LoggingPhase.OneTime, String.Format("VM {0} processed", currentVm.ManagedObjectID));
						}
					}
					else
					{
						log.DebugFormat("No corresponding VM name found in network adapter statistics. Adapter name: {0}", networkAdapterName);
					}
				}
			}
			LogPollDetails(LoggingPhase.End);
		}
	}
}
