/*
 * Tests how raw VMware property sets become entity objects, and which properties and counters an
 * entity class asks for under each API version. Object builds a VMwareObject from alternating
 * property names and values plus counter values. ProceedVMwObject fills a list of one entity type
 * from the objects stored under a class name. The nested PhysicalNic and enums have the shape of
 * the older proxy types, so the host test shows values converted by member name. Counters and
 * Counted check the counter names built from PropertyName attributes, and the theory maps version
 * strings to VmwareApiVersion.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValteMex.VIM.Common.VMWareAPI;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util;
using ValteMex.VIM.VMware.Util.VMwareEntities;
using Xunit;

namespace ValteMex.Tests.VMware
{
	public class EntityTests
	{
		// shapes of the older (vim2) proxy's types: converted to Vim25Api by property and member name
		public class PhysicalNic { public string device { get; set; } public string mac { get; set; } }
		/// <summary>
		/// Member names match Vim25Api's, and the host test expects notResponding to convert by
		/// name.
		/// </summary>
		public enum HostSystemConnectionState { connected, notResponding, disconnected }
		/// <summary>
		/// The host test passes black and expects the converted status to be gray.
		/// </summary>
		public enum ManagedEntityStatus { gray, green, yellow, red, black }

		private static VMwareObject Object(string id, object[] properties, params VMwarePerformanceCounterValue[] counters)
		{
			var o = new VMwareObject { Value = id, PerformanceCounterValues = counters.ToList() };
			// Properties come as name and value pairs, so the array must have an even length; with
			// an odd length the last index lies past the end and throws.
			for (int i = 0; i < properties.Length; i += 2)
				o.Properties.Add(new VMwareObjectProperty { Property = (string)properties[i], Value = properties[i + 1] });
			return o;
		}

		private static VMwarePerformanceCounterValue Counter(string name, double value)
		{
			return new VMwarePerformanceCounterValue { CounterName = name, Value = value };
		}

		[Fact]
		public void ProceedVMwObjectFillsEntitiesFromPropertySets()
		{
			var objects = new Dictionary<string, List<VMwareObject>>
			{
				{ "HostSystem", new List<VMwareObject> { Object("host-9",
					new object[] { "NAME", "esx01", "summary.hardware.cpuMhz", 2400, "parent", new Vim25Api.ManagedObjectReference { type = "ComputeResource", Value = "domain-s7" },
						"config.network.pnic", new[] { new PhysicalNic { device = "vmnic0", mac = "00:50:56:01:02:03" } },
						"runtime.connectionState", HostSystemConnectionState.notResponding, "overallStatus", ManagedEntityStatus.black, "summary.hardware.vendor", null },
					Counter("cpu.usage.average", 12.5), Counter("cpu.usage.average", 99), Counter("mem.usage.average", 40)) } },
				{ "VirtualMachine", new List<VMwareObject> { Object("vm-20", new object[] { "name", "web01", "runtime.powerState", Vim25Api.VirtualMachinePowerState.poweredOn }) } },
				{ "ResourcePool", new List<VMwareObject> { Object("resgroup-8", new object[] { "name", "Resources", "runtime.cpu.maxUsage", 9600L }) } },
				{ "ClusterComputeResource", new List<VMwareObject> { Object("domain-c7", new object[] { "name", "Cluster" }, Counter("clusterServices.effectivecpu.average", 7000)) } }
			};

			var hosts = new List<VMwHostSystem>();
			VMwareResultHelper.ProceedVMwObject("HostSystem", objects, hosts);
			var host = Assert.Single(hosts);
			Assert.Equal("host-9", host.ObjectID);
			Assert.Equal("esx01", host.HostName);
			Assert.Equal(2400, host.CpuMhz);
			Assert.Equal("domain-s7", host.Parent.Value);
			// A null property value leaves Vendor null.
			Assert.Null(host.Vendor);
			Assert.Equal("vmnic0", Assert.Single(host.Pnic).device);
			Assert.Equal(Vim25Api.HostSystemConnectionState.notResponding, host.ConnectionState);
			Assert.Equal(Vim25Api.ManagedEntityStatus.gray, host.OverallStatus);
			Assert.Equal(12.5, host.CpuLoad.Value);
			Assert.Equal(40, host.MemUsage.Value);
			// With no network counter, the rate is an empty counter object, not null.
			Assert.NotNull(host.NetworkUsageRate);
			Assert.Null(host.NetworkUsageRate.CounterName);

			var vms = new List<VMwVirtualMachine>();
			VMwareResultHelper.ProceedVMwObject("VirtualMachine", objects, vms);
			Assert.Equal(Vim25Api.VirtualMachinePowerState.poweredOn, Assert.Single(vms).PowerState);
			var pools = new List<VMwResourcePool>();
			VMwareResultHelper.ProceedVMwObject("ResourcePool", objects, pools);
			Assert.Equal(9600L, Assert.Single(pools).CpuMaxUsage);
			var clusters = new List<VMwCluster>();
			VMwareResultHelper.ProceedVMwObject("ClusterComputeResource", objects, clusters);
			// Nothing is stored under Datacenter, so this call adds nothing and the list keeps one
			// cluster.
			VMwareResultHelper.ProceedVMwObject("Datacenter", objects, clusters);
			Assert.Equal(7000, Assert.Single(clusters).EffectiveCpu.Value);
		}

		public class Counters
		{
			/// <summary>
			/// The test expects the collection-typed property to give disk.usage.average.all and
			/// the double-typed one disk.read.average.one.
			/// </summary>
			[PropertyName("disk.usage.average", true)] public VMwarePerformanceCounterValueCollection All { get; set; }
			[PropertyName("disk.read.average", true)] public double One { get; set; }
		}

		[ClassName("Counted")]
		public class Counted : Counters { }

		[Fact]
		public void ClassDescriptionKeepsPropertiesOfTheApiVersion()
		{
			// 2.5u2 and 4.1.0 give the same cluster properties but different counters: two for the
			// old version and seven for the newer one.
			var old = new VMwareClassDescription(typeof(VMwCluster), VmwareApiVersionHelper.Get("2.5u2"));
			var current = new VMwareClassDescription(typeof(VMwCluster), VmwareApiVersionHelper.Get("4.1.0"));
			Assert.Equal("ClusterComputeResource", old.ClassName);
			Assert.Contains("configuration.drsConfig.enabled", old.Properties);
			Assert.Equal(new[] { "clusterServices.effectivecpu.average.one", "clusterServices.effectivemem.average.one" }, old.PerformanceCounters);
			Assert.Equal(old.Properties, current.Properties);
			Assert.Contains("mem.totalmb.average.one", current.PerformanceCounters);
			Assert.Equal(7, current.PerformanceCounters.Count);

			Assert.Equal(new[] { "disk.usage.average.all", "disk.read.average.one" }, new VMwareClassDescription(typeof(Counted), VmwareApiVersion.Earlier25).PerformanceCounters);
			// Counters lacks the ClassName attribute that Counted has, and building its
			// description throws a plain Exception.
			Assert.Throws<Exception>(() => new VMwareClassDescription(typeof(Counters), VmwareApiVersion.Newer));
		}

		[Theory]
		[InlineData("2.5u2", VmwareApiVersion.Version25u2)]
		[InlineData("2.5.0", VmwareApiVersion.Version25)]
		[InlineData("4.0", VmwareApiVersion.Version40)]
		[InlineData("4.1", VmwareApiVersion.Version41)]
		[InlineData("2.0", VmwareApiVersion.Earlier25)]
		[InlineData("5.5", VmwareApiVersion.Newer)]
		public void ApiVersionsFollowReleaseOrder(string version, VmwareApiVersion expected)
		{
			Assert.Equal(expected, VmwareApiVersionHelper.Get(version));
			// All includes every version. The Version40 check relies on the enum values following
			// release order, so later versions compare greater.
			Assert.True(VmwareApiVersionHelper.IsSupported(expected, VmwareApiVersion.All));
			Assert.Equal(expected >= VmwareApiVersion.Version40, VmwareApiVersionHelper.IsSupported(expected, VmwareApiVersion.Version40));
		}
	}
}
