using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Repository.Hierarchy;
using ValteMex.Orion.Pollers.Framework;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Pollers.HyperV.Poller;
using ValteMex.VIM.Pollers.HyperV.Results;
using ValteMex.VIM.Pollers.HyperV.Settings;
using ValteMex.VIM.Pollers.HyperV.WMI;
using ValteMex.VIM.Strings;
using Xunit;

namespace ValteMex.Tests.HyperV
{
	/// <summary>
	/// A folder of WMI repositories for stubs/Wmi: the two sample files (127.0.0.1 Hyper-V host, 127.0.0.2
	/// without Hyper-V) and variants of the Hyper-V host made from the first.
	/// </summary>
	public class WmiRepositoryFolder : IDisposable
	{
		/// <summary>
		/// Each constant is both the address a test polls and the name of the variant file written
		/// for it.
		/// </summary>
		public const string NoHostRow = "127.0.0.11", NoService = "127.0.0.12", ThousandVms = "127.0.0.13";
		/// <summary>
		/// A new GUID per fixture gives every run its own folder.
		/// </summary>
		private readonly string folder = Path.Combine(Path.GetTempPath(), "wmi-repository-" + Guid.NewGuid().ToString("N"));

		public WmiRepositoryFolder()
		{
			var samples = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperV", "repository");
			Directory.CreateDirectory(folder);
			foreach (var file in Directory.GetFiles(samples, "*.xml"))
				File.Copy(file, Path.Combine(folder, Path.GetFileName(file)));
			// Removes the computer system instance whose Name equals its ElementName; polling this
			// variant is expected to fail with VIMLIBCODE_PF0_1.
			Variant(NoHostRow, doc => Instances(doc, "Msvm_ComputerSystem").First(i => Value(i, "Name") == Value(i, "ElementName")).Remove());
			Variant(NoService, doc => Instances(doc, "Msvm_VirtualSystemManagementService").Remove());
			Variant(ThousandVms, doc =>
			{
				// The last computer system instance is cloned 997 times, each with a fresh
				// upper-case GUID as Name; with the three machines already there that makes the
				// 1000 the compression test expects.
				var vm = Instances(doc, "Msvm_ComputerSystem").Last();
				for (int n = 0; n < 997; n++)
				{
					var copy = new XElement(vm);
					copy.Elements("p").First(p => (string)p.Attribute("name") == "Name").Value = Guid.NewGuid().ToString().ToUpperInvariant();
					vm.AddAfterSelf(copy);
				}
			});
			// Set last, so the variable points at the folder only once every file exists; it is
			// process-wide, which is why the tests that read it share one collection.
			Environment.SetEnvironmentVariable("VALTEMEX_WMI_REPOSITORY", folder);
		}

		private void Variant(string address, Action<XDocument> change)
		{
			var doc = XDocument.Load(Path.Combine(folder, "127.0.0.1.xml"));
			change(doc);
			doc.Save(Path.Combine(folder, address + ".xml"));
		}

		private static System.Collections.Generic.IEnumerable<XElement> Instances(XDocument doc, string className)
		{
			// Yields the instance elements of every class element whose name attribute is the
			// given class.
			return doc.Descendants("class").Where(c => (string)c.Attribute("name") == className).Elements("instance");
		}

		private static string Value(XElement instance, string name)
		{
			return instance.Elements("p").First(p => (string)p.Attribute("name") == name).Value;
		}

		public void Dispose()
		{
			Directory.Delete(folder, true);
		}
	}

	[CollectionDefinition("WMI repository")]
	public class WmiRepositoryCollection : ICollectionFixture<WmiRepositoryFolder>
	{
	}

	[Collection("WMI repository")]
	public class HyperVPollerTests
	{
		private static HyperVPollerResult Poll(string address)
		{
			return (HyperVPollerResult)new HyperVPollerGeneric().Poll(new GlobalSettingsBase(), Node(address), new HyperVPollerSettings { NodeId = 7 }, null);
		}

		/// <summary>The poll count of this process's Hyper-V poller performance counters.</summary>
		private static long PollCount()
		{
			// Returns 0 when the counter category is not installed; otherwise the counter is
			// opened read-only on this process's instance, named PID: plus the process id.
			if (!PerformanceCounterCategory.Exists("ValteMex: PollerVIM Benchmarks"))
				return 0;
			using (var counter = new PerformanceCounter("ValteMex: PollerVIM Benchmarks", "AvgWmiHyperVPollerIterator", "PID:" + Process.GetCurrentProcess().Id, true))
				return counter.RawValue;
		}

		private static SettingsBase Node(string address)
		{
			return new SettingsBase { TargetIP = IPAddress.Parse(address) };
		}

		[Fact]
		public void H1_PollReadsHostAndVirtualMachines()
		{
			long polls = PollCount();
			var result = Poll("127.0.0.1");

			// The poll must have raised this process's poll counter.
			Assert.True(PollCount() > polls);
			Assert.Equal(ResultState.Success, result.Outcome);
			// Three machines stay below the compression count, so the list is left uncompressed.
			Assert.Null(result.CompressedVirtualMachines);
			var host = result.HyperVHost;
			Assert.Equal(new object[] { "HV01", "Example Systems Inc.", "6.1.7601.17514", VirtualizationPlatform.HyperV, VimManagedStatus.NotInMaintenance },
				new object[] { host.HostName, host.Vendor, host.VMwareProductVersion, host.Platform, host.ManagedStatus });
			Assert.Equal(new[] { 16, 2, 2000, 976562, 3, 2 }, new[] { host.CpuCoreCount.Value, host.CpuPkgCount, host.CpuMhz, host.NetworkCapacityKbps, host.VmCount, host.VmRunningCount });
			Assert.Equal(new[] { 20d, 24576d, 75d, 1124d, 552d, 572d }, new[] { host.CpuLoad.Avg, host.MemUsageMB.Avg, host.MemUsage.Max, host.NetworkUsageRate.Avg, host.NetworkTransmitRate.Min, host.NetworkReceiveRate.Max });
			// Utilization is the average usage rate 1124 times 8, divided by the capacity 976562,
			// times 100, compared to six decimal places.
			Assert.Equal(1124d * 8 / 976562 * 100, host.NetworkUtilization.Avg, 6);

			var vms = result.VirtualMachines.ToDictionary(vm => vm.Name);
			var web = vms["web01"];
			Assert.Equal(new Guid("5D8C2F3A-1B2C-4D5E-8F90-A1B2C3D4E5F6"), web.UUID);
			Assert.Equal(VirtualMachineStateType.PoweredOn, web.PowerState.StateType);
			Assert.Equal(GuestStateType.Running, web.GuestState.StateType);
			Assert.Equal("web01.example.local", web.GuestDnsName);
			Assert.Equal("Windows Server 2008 R2 Standard", web.GuestName);
			Assert.Equal("10.0.0.21", web.IPAddress);
			Assert.Equal(new[] { "10.0.0.21", "169.254.10.5", "fe80::1c2d:3e4f:5a6b:7c8d", "2001:db8::21" }, web.IPAddresses);
			Assert.Equal(new[] { "00155D010A01", "00155D010A02" }, web.MACAddresses);
			Assert.Equal(new[] { 25d, 8000d, 70d, 2867.2, 24d, 11d, 13d }, new[] { web.CpuUsage.Avg, web.CpuUsageMHz.Avg, web.MemoryUsage.Avg, web.MemoryUsageMB.Avg, web.NetworkUsageRate.Avg, web.NetworkTransmitRate.Avg, web.NetworkReceiveRate.Avg });
			Assert.Equal(4096L * 1024 * 1024, web.MemoryConfigured);
			Assert.Equal(8000, web.CPUShares);

			// sql01: degraded operational status, a free-memory figure out of range (ignored), an address that is none.
			var sql = vms["sql01"];
			Assert.Equal(VimManagedStatus.MaintenanceMode, sql.ManagedStatus);
			Assert.Equal(new[] { "10.0.0.22" }, sql.IPAddresses);
			Assert.Equal(0d, sql.MemoryUsage.Avg);
			Assert.Equal(50d, sql.NetworkUsageRate.Avg);
			var test = vms["test01"];
			Assert.Equal(VirtualMachineStateType.PoweredOff, test.PowerState.StateType);
			Assert.Equal(GuestStateType.Inactive, test.GuestState.StateType);
			Assert.Empty(test.MACAddresses);
		}

		[Fact]
		public void H1_VmListIsCompressedAtTheConfiguredCount()
		{
			// 1000 machines reach the configured count, so VirtualMachines is empty until
			// Decompress restores all of them, MAC addresses included.
			var result = Poll(WmiRepositoryFolder.ThousandVms);

			Assert.Equal(ResultState.Success, result.Outcome);
			Assert.Equal(1000, result.HyperVHost.VmCount);
			Assert.Empty(result.VirtualMachines);
			result.Decompress();
			Assert.Equal(1000, result.VirtualMachines.Count);
			Assert.Equal(new[] { "00155D010A01", "00155D010A02" }, result.VirtualMachines.First(vm => vm.Name == "web01").MACAddresses);
		}

		[Theory]
		[InlineData(WmiRepositoryFolder.NoHostRow, "VIMLIBCODE_PF0_1")]
		[InlineData(WmiRepositoryFolder.NoService, "VIMLIBCODE_PF0_2")]
		public void H1_PollFailsWithoutHostRowOrManagementService(string address, string message)
		{
			var result = Poll(address);

			Assert.Equal(ResultState.Failed, result.Outcome);
			// The expected message is read by name from the Resources class through reflection, so
			// the test follows whatever text the resource holds.
			Assert.Equal(typeof(Resources).GetProperty(message).GetValue(null), result.Error.ErrorMessage);
			// A failed poll still returns a host object, with zero machines.
			Assert.Equal(0, result.HyperVHost.VmCount);
		}

		[Fact]
		public void H1_WmiErrorIsRepeatedThenReportedAsFailure()
		{
			var appender = new MemoryAppender();
			// A memory appender on the root logger captures the retry messages; it is removed
			// right after the poll so later tests do not keep feeding it.
			BasicConfigurator.Configure(appender);
			var result = Poll("127.0.0.2");
			((Hierarchy)LogManager.GetRepository()).Root.RemoveAppender(appender);

			Assert.Equal(ResultState.Failed, result.Outcome);
			Assert.Contains("Invalid namespace", result.Error.ErrorMessage);
			// the default retry count repeats the poll twice before it fails
			Assert.Contains(appender.GetEvents(), e => e.RenderedMessage.EndsWith(" poll of 127.0.0.2 failed after 3 attempts."));
		}

		[Fact]
		public void H2_HyperVIsSupportedOnlyWithTheServerFeature()
		{
			Assert.True(new HyperVPollerGeneric().IsHyperVSupported(new GlobalSettingsBase(), Node("127.0.0.1"), null));
			Assert.False(new HyperVPollerGeneric().IsHyperVSupported(new GlobalSettingsBase(), Node("127.0.0.2"), null));
		}

		[Fact]
		public void H3_InventoryListsGuestAddressesWithoutIgnoredOnes()
		{
			var result = (HyperVInventoryResult)new HyperVPollerGeneric().DoInventory(new GlobalSettingsBase(), Node("127.0.0.1"), new HyperVInventorySettings(), null);

			Assert.Equal(ResultState.Success, result.Outcome);
			Assert.True(result.IsSupported);
			// App.config ignores link-local addresses; "bad-address" is no address.
			Assert.Equal(new[] { "10.0.0.21", "2001:db8::21", "10.0.0.22" }, result.IpAdresses);
		}

		[Fact]
		public void H3_InventoryFailsWithoutHyperVOrWithOtherSettings()
		{
			var poller = new HyperVPollerGeneric();
			var result = (HyperVInventoryResult)poller.DoInventory(new GlobalSettingsBase(), Node("127.0.0.2"), new HyperVInventorySettings(), null);

			// The error code is compared as 1u because it is unsigned and object equality checks
			// the type.
			Assert.Equal(new object[] { ResultState.Failed, false, 1u }, new object[] { result.Outcome, result.IsSupported, result.Error.Code });
			Assert.Contains("Invalid namespace", result.Error.ErrorMessage);
			// Plain InventorySettingsBase is refused with ArgumentException, even for the Hyper-V
			// host.
			Assert.Throws<ArgumentException>(() => poller.DoInventory(new GlobalSettingsBase(), Node("127.0.0.1"), new InventorySettingsBase(), null));
		}
	}
}
