// Stand-in for the WMI methods the Hyper-V poller calls: Msvm_VirtualSystemManagementService.GetSummaryInformation
// of the virtualization namespace, answered from the repository's Msvm_VirtualSystemSettingData and
// Msvm_SummaryInformation instances (one summary instance per VM, Name = the VM's GUID).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Management
{
	internal static class WmiMethods
	{
		private const string ServiceClass = "Msvm_VirtualSystemManagementService";
		private const string SummaryMethod = "GetSummaryInformation";

		/// <summary>The RequestedInformation codes of GetSummaryInformation and the summary properties they name.</summary>
		private static readonly Dictionary<uint, string> SummaryCodes = new Dictionary<uint, string>
		{
			{ 0, "Name" }, { 1, "ElementName" }, { 2, "CreationTime" }, { 3, "Notes" }, { 4, "NumberOfProcessors" },
			{ 100, "EnabledState" }, { 101, "ProcessorLoad" }, { 103, "MemoryUsage" }, { 104, "Heartbeat" },
			{ 105, "UpTime" }, { 106, "GuestOperatingSystem" }, { 109, "HealthState" }, { 110, "OperationalStatus" },
			{ 112, "MemoryAvailable" }, { 113, "AvailableMemoryBuffer" }
		};

		private static bool IsSummaryMethod(string className, string methodName)
		{
			return string.Equals(className, ServiceClass, StringComparison.OrdinalIgnoreCase)
				&& string.Equals(methodName, SummaryMethod, StringComparison.OrdinalIgnoreCase);
		}

		public static ManagementBaseObject GetInParameters(string className, string methodName)
		{
			if (!IsSummaryMethod(className, methodName))
				throw new ManagementException("Method not found ");
			var parameters = new ManagementBaseObject("__PARAMETERS");
			parameters.Add("SettingData", null);
			parameters.Add("RequestedInformation", null);
			return parameters;
		}

		/// <summary>
		/// Returns ReturnValue 0 and one summary object per setting-data path that names a known
		/// Msvm_VirtualSystemSettingData instance, holding the requested properties the VM's summary has.
		/// </summary>
		public static ManagementBaseObject Invoke(WmiRepository.Namespace ns, string className, string methodName, ManagementBaseObject inParameters)
		{
			if (!IsSummaryMethod(className, methodName))
				throw new ManagementException("Method not found ");
			var paths = (IEnumerable)inParameters["SettingData"] ?? new string[0];
			var codes = ((IEnumerable)inParameters["RequestedInformation"] ?? new uint[0]).Cast<object>()
				.Select(c => Convert.ToUInt32(c, CultureInfo.InvariantCulture)).ToList();
			var summaries = new List<ManagementBaseObject>();
			foreach (string path in paths)
			{
				var relative = new ManagementPath(path).RelativePath ?? string.Empty;
				var keyStart = relative.IndexOf("InstanceID=", StringComparison.OrdinalIgnoreCase);
				if (keyStart < 0)
					continue;
				var instanceId = relative.Substring(keyStart + "InstanceID=".Length).Trim('"');
				var settings = ns.GetClass("Msvm_VirtualSystemSettingData")
					.FirstOrDefault(i => string.Equals(i.Get("InstanceID") as string, instanceId, StringComparison.OrdinalIgnoreCase));
				if (settings == null)
					continue;
				var vm = settings.Get("SystemName") as string;
				var summary = ns.GetClass("Msvm_SummaryInformation")
					.FirstOrDefault(i => string.Equals(i.Get("Name") as string, vm, StringComparison.OrdinalIgnoreCase));
				if (summary == null)
					continue;
				var result = new ManagementBaseObject("Msvm_SummaryInformation");
				foreach (var code in codes)
				{
					string name;
					// A requested code missing from this table is skipped without error, while the
					// real method defines further codes, such as one for a processor load history.
					if (SummaryCodes.TryGetValue(code, out name) && summary.Has(name))
						result.Add(name, summary.Get(name));
				}
				summaries.Add(result);
			}
			var outParameters = new ManagementBaseObject("__PARAMETERS");
			// ReturnValue is fixed at 0 in this stub, whereas the real service returns a non-zero
			// code when the call fails.
			outParameters.Add("ReturnValue", 0u);
			outParameters.Add("SummaryInformation", summaries.ToArray());
			return outParameters;
		}
	}
}
