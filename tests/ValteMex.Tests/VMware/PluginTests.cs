/*
 * Tests the VMware polling extension loaders after VMwareTestSupport.BuildPlugin has built the
 * test plug-in. Context gives a polling context for node 42 with an empty ignore list. The first
 * test uses it to read the polled entities and to run the extensions, then repeats the run with
 * TestPolling ignored. The second test registers two module names in ModuleExtensions and hands
 * results for them to the result processor loader under a random node id. It then expects no
 * processor output files, since no module is licensed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ValteMex.VIM.Contract;
using Xunit;

namespace ValteMex.Tests.VMware
{
	public class PluginTests
	{
		private static VmwarePollingJobContext Context()
		{
			return new VmwarePollingJobContext { ApiVersion = VmwareApiVersion.Newer, NodeID = 42, IgnoredModules = new List<string>() };
		}

		[Fact]
		public void PollingExtensionsRunInTheirOwnDomains()
		{
			VMwareTestSupport.BuildPlugin();
			var loader = VmwarePollingExtensionLoader.Instance;

			var entity = Assert.Single(loader.GetPolledEntities(Context()));
			Assert.Equal("Datastore", entity.ClassName);
			Assert.Equal(new[] { "summary.capacity" }, entity.Properties);

			// the failing extension is logged and left out
			var result = Assert.Single(loader.ExecutePollExtensions(Context()));
			Assert.Equal("TestPolling", result.ModuleName);
			// The result text holds the extension's domain name and node 42 from the context, so
			// the extension ran in its own domain with the context passed in.
			Assert.Equal("domain-TestPolling|42", Encoding.UTF8.GetString(result.Result));

			var context = Context();
			context.IgnoredModules.Add("TestPolling");
			Assert.Empty(loader.ExecutePollExtensions(context));
		}

		[Fact]
		public void ResultProcessorsOfUnlicensedModulesAreSkipped()
		{
			VMwareTestSupport.BuildPlugin();
			string[] modules = { "VMwareTestFirst", "VMwareTestSecond" };
			foreach (string module in modules)
				VMwareTestSupport.Sql("INSERT OR IGNORE INTO ModuleExtensions (ModuleName) VALUES (@p0)", module);
			// A random node number keeps output files left by an earlier run from matching the
			// names checked below.
			int node = new Random().Next(100000, 999999);

			var results = modules.Select(m => new VmwarePollingExtensionResult { ModuleName = m, Result = Encoding.UTF8.GetBytes(m) }).ToList();
			VmwareResultProcessorLoader.Instance.DistributePollingResults(new VmwareJobResultContext { NodeId = node }, results);

			// the licence source licenses no module, so no processor runs
			foreach (string module in modules)
				Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), module + "-" + node + ".processed")));
			// The table lists exactly these two modules, although neither was processed.
			Assert.Equal(modules, ExtensionHelper.GetExtensionModules().Select(m => m.ModuleName).OrderBy(m => m));
		}
	}
}
