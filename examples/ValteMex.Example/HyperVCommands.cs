/*
 * Calls the Hyper-V poller directly for one address given on the command line. Poll fetches a poll
 * result and unpacks the VM list when it arrived compressed, then prints the host's figures and
 * each VM. Inventory asks whether Hyper-V is supported and lists the VM addresses that an
 * inventory found. Both build node settings from the address alone and return 0 only when the
 * outcome is Success, 1 otherwise, and 2 for a wrong argument count.
 */
using System;
using System.Linq;
using System.Net;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Pollers.HyperV.Poller;
using ValteMex.VIM.Pollers.HyperV.Results;
using ValteMex.VIM.Pollers.HyperV.Settings;
using ValteMex.VIM.Pollers.HyperV.WMI;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for Hyper-V polling (005): the example does the pollers framework host's part (settings,
	/// poll, inventory, unpacking a compressed VM list). WMI is answered by stubs/Wmi from the repository
	/// file that VALTEMEX_WMI_REPOSITORY's folder holds for the address.
	/// </summary>
	internal static class HyperVCommands
	{
		public static int Poll(string[] args)
		{
			if (args.Length != 1)
				return Usage("hyperv-poll <address>");
			var poller = new HyperVPollerGeneric();
			// A fixed node ID of 1 goes in the poller settings; the cast expects Poll to return a
			// HyperVPollerResult.
			var result = (HyperVPollerResult)poller.Poll(new GlobalSettingsBase(), NodeSettings(args[0]), new HyperVPollerSettings { NodeId = 1 }, null);
			Console.WriteLine("Outcome: {0}{1}", result.Outcome, result.Error == null ? string.Empty : " - " + result.Error.ErrorMessage);
			if (result.CompressedVirtualMachines != null)
			{
				Console.WriteLine("VM list came compressed ({0} bytes)", result.CompressedVirtualMachines.Length);
				// When the list came compressed, Decompress runs here, before VirtualMachines is
				// read below.
				result.Decompress();
			}
			var h = result.HyperVHost;
			Console.WriteLine("Host {0} ({1}): {2} {3}, {4}, vmms {5}, status {6}", h.HostName, h.IPAddress, h.Vendor, h.Model, h.VMwareProductName, h.VMwareProductVersion, h.ManagedStatus);
			Console.WriteLine("  CPU: {0} x{1}, {2} cores, {3} MHz, load {4} %", h.ProcessorType, h.CpuPkgCount, h.CpuCoreCount, h.CpuMhz, h.CpuLoad);
			// MemorySize is divided by 1024*1024 for megabytes, so 8589934592 prints 8192; integer
			// division drops any remainder.
			Console.WriteLine("  Memory: {0} MB, used {1} MB ({2} %)", h.MemorySize / (1024 * 1024), h.MemUsageMB, h.MemUsage);
			Console.WriteLine("  Network: {0} KB/s (sent {1}, received {2}), capacity {3} kbit/s, utilisation {4} %",
				h.NetworkUsageRate, h.NetworkTransmitRate, h.NetworkReceiveRate, h.NetworkCapacityKbps, h.NetworkUtilization);
			Console.WriteLine("  VMs: {0}, running {1}", h.VmCount, h.VmRunningCount);
			foreach (var vm in result.VirtualMachines)
			{
				Console.WriteLine("VM {0} {1}: {2}, guest {3}, status {4}, dns {5}, os {6}, ip {7} [{8}], mac [{9}], cpu {10} % ({11} MHz), memory {12} MB used {13} % ({14} MB), network {15} KB/s (sent {16}, received {17})",
					vm.Name, vm.UUID, vm.PowerState.StateType, vm.GuestState.StateType, vm.ManagedStatus, vm.GuestDnsName, vm.GuestName,
					vm.IPAddress, string.Join(" ", vm.IPAddresses), string.Join(" ", vm.MACAddresses), vm.CpuUsage, vm.CpuUsageMHz,
					vm.MemoryConfigured / (1024 * 1024), vm.MemoryUsage, vm.MemoryUsageMB, vm.NetworkUsageRate, vm.NetworkTransmitRate, vm.NetworkReceiveRate);
			}
			return result.Outcome == ResultState.Success ? 0 : 1;
		}

		public static int Inventory(string[] args)
		{
			if (args.Length != 1)
				return Usage("hyperv-inventory <address>");
			var poller = new HyperVPollerGeneric();
			// The support check and the inventory each get their own settings, and the inventory
			// runs whatever the check answered.
			bool supported = poller.IsHyperVSupported(new GlobalSettingsBase(), NodeSettings(args[0]), null);
			Console.WriteLine("Hyper-V supported: {0}", supported ? "yes" : "no (not supported)");
			var result = (HyperVInventoryResult)poller.DoInventory(new GlobalSettingsBase(), NodeSettings(args[0]), new HyperVInventorySettings(), null);
			Console.WriteLine("Inventory: {0}{1}", result.Outcome, result.Error == null ? string.Empty : " - " + result.Error.ErrorMessage);
			foreach (var address in result.IpAdresses)
				Console.WriteLine("VM address {0}", address);
			return result.Outcome == ResultState.Success ? 0 : 1;
		}

		private static SettingsBase NodeSettings(string address)
		{
			// IPAddress.Parse throws FormatException for text that is not an IP address.
			return new SettingsBase { TargetIP = IPAddress.Parse(address) };
		}

		private static int Usage(string text)
		{
			Console.Error.WriteLine("usage: ValteMex.Example.exe " + text);
			return 2;
		}
	}
}
