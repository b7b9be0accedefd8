using System;
using System.Collections.Generic;
using System.Linq;
using Vim25Api;
using ValteMex.Common.Collections;
using ValteMex.Logging;
using ValteMex.VIM.Common.VMWareAPI;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util;
using ValteMex.VIM.VMware.Util.VMwareEntities;
using ValteMex.VIM.VMware.Util.VMwareService;

namespace ValteMex.VIM.VMware.Jobs
{
	/// <summary>
	/// Reads the ESX hosts and virtual machines of a vCenter or ESX server and their addresses.
	/// </summary>
	public static class VMwareEntityReader
	{
		private static readonly Log log = new Log();

		/// <summary>
		/// Logs in at <paramref name="uri"/> (a vim25 SDK address), reads every HostSystem and
		/// VirtualMachine below the root folder with their mapped properties, and logs out.
		/// </summary>
		public static SWTuple<List<VMwHostSystem>, List<VMwVirtualMachine>> ReadEsxHostsAndVirtualMachines(string uri, int timeout, string user, string pwd)
		{
			var connection = new VMwareVim25Connection("ServiceInstance");
			try
			{
				connection.Connect(timeout, uri, user, pwd);
				VmwareApiVersion apiVersion = VmwareApiVersionHelper.Get(connection.ServiceContent.about.version ?? string.Empty);
				var host = new VMwareClassDescription(typeof(VMwHostSystem), apiVersion);
				var machine = new VMwareClassDescription(typeof(VMwVirtualMachine), apiVersion);

				var filter = new PropertyFilterSpec
				{
					propSet = new[]
					{
						new PropertySpec { type = host.ClassName, pathSet = host.Properties.ToArray() },
						new PropertySpec { type = machine.ClassName, pathSet = machine.Properties.ToArray() }
					},
					objectSet = new[] { new ObjectSpec { obj = connection.Root, skip = false, selectSet = InventoryTraversal() } }
				};
				ObjectContent[] contents = connection.Service.RetrieveProperties(connection.PropCol, new[] { filter }) ?? new ObjectContent[0];
				log.DebugFormat("{0} objects read from {1}.", contents.Length, uri);

				var classObjects = new Dictionary<string, List<VMwareObject>>();
				foreach (ObjectContent content in contents)
				{
					var vmwareObject = new VMwareObject { Value = content.obj.Value };
					foreach (DynamicProperty property in content.propSet ?? new DynamicProperty[0])
						vmwareObject.Properties.Add(new VMwareObjectProperty { Property = property.name, Value = property.val });
					List<VMwareObject> objects;
					if (!classObjects.TryGetValue(content.obj.type, out objects))
						classObjects[content.obj.type] = objects = new List<VMwareObject>();
					objects.Add(vmwareObject);
				}

				var hosts = new List<VMwHostSystem>();
				var machines = new List<VMwVirtualMachine>();
				VMwareResultHelper.ProceedVMwObject(host.ClassName, classObjects, hosts);
				VMwareResultHelper.ProceedVMwObject(machine.ClassName, classObjects, machines);
				return new SWTuple<List<VMwHostSystem>, List<VMwVirtualMachine>>(hosts, machines);
			}
			finally
			{
				connection.Disconnect();
			}
		}

		/// <summary>
		/// The way from the root folder down to the hosts and virtual machines: folders, datacenters,
		/// compute resources.
		/// </summary>
		private static SelectionSpec[] InventoryTraversal()
		{
			SelectionSpec folder = new SelectionSpec { name = "folderTraversal" };
			return new SelectionSpec[]
			{
				new TraversalSpec { name = "folderTraversal", type = "Folder", path = "childEntity", skip = false, selectSet = new[] { folder, new SelectionSpec { name = "datacenterHostTraversal" }, new SelectionSpec { name = "datacenterVmTraversal" }, new SelectionSpec { name = "computeResourceTraversal" } } },
				new TraversalSpec { name = "datacenterHostTraversal", type = "Datacenter", path = "hostFolder", skip = false, selectSet = new[] { folder } },
				new TraversalSpec { name = "datacenterVmTraversal", type = "Datacenter", path = "vmFolder", skip = false, selectSet = new[] { folder } },
				new TraversalSpec { name = "computeResourceTraversal", type = "ComputeResource", path = "host", skip = false }
			};
		}

		/// <summary>
		/// Every address of the host: its console, kernel and physical adapters.
		/// </summary>
		public static List<string> GetAddressesForEsxHost(VMwHostSystem host)
		{
			IEnumerable<string> physical = (host.Pnic ?? new PhysicalNic[0]).Select(nic => nic.spec == null || nic.spec.ip == null ? null : nic.spec.ip.ipAddress);
			return GetConsoleAddressesForEsxHost(host).Concat(GetVnicAddressesForEsxHost(host)).Concat(physical.Where(ip => !string.IsNullOrEmpty(ip))).Distinct().ToList();
		}

		/// <summary>
		/// The addresses of the host's management (service console) adapters.
		/// </summary>
		public static List<string> GetConsoleAddressesForEsxHost(VMwHostSystem host)
		{
			return GetAddresses(host.ConsoleVnic);
		}

		/// <summary>
		/// The addresses of the host's kernel (vmkernel) adapters.
		/// </summary>
		public static List<string> GetVnicAddressesForEsxHost(VMwHostSystem host)
		{
			return GetAddresses(host.Vnic);
		}

		/// <summary>
		/// The guest's primary address and those of all its adapters, each once.
		/// </summary>
		public static IEnumerable<string> GetAddressesForGuest(VMwVirtualMachine machine)
		{
			var addresses = new List<string> { machine.IPAddress };
			foreach (GuestNicInfo nic in machine.NetworkInfo ?? new GuestNicInfo[0])
				addresses.AddRange(nic.ipAddress ?? new string[0]);
			return addresses.Where(ip => !string.IsNullOrEmpty(ip)).Distinct().ToList();
		}

		private static List<string> GetAddresses(HostVirtualNic[] nics)
		{
			return (nics ?? new HostVirtualNic[0])
				.Select(nic => nic.spec == null || nic.spec.ip == null ? null : nic.spec.ip.ipAddress)
				.Where(ip => !string.IsNullOrEmpty(ip)).Distinct().ToList();
		}
	}
}
