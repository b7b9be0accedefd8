/*
 * Holds the result-processor plug-ins for the process and hands each module its share of a polling
 * run's results.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValteMex.Logging;
using ValteMex.VIM.Common;
using ValteMex.Orion.Core.Common;

namespace ValteMex.VIM.Contract
{
    public class VmwareResultProcessorLoader
    {
        #region Constructors

        private static readonly Log log = new Log();
        /// <summary>
        /// Volatile, so the double-checked read in Instance sees a fully built object.
        /// </summary>
        private static volatile VmwareResultProcessorLoader instance;
        private static object syncRoot = new Object();
        /// <summary>
        /// Keyed by each plug-in's reported module name; the values are the wrappers built by
        /// PluginHelper.
        /// </summary>
        private Dictionary<string, IVimVmwareResultProcessor> extensionObjects;


        /// <summary>
        /// Plug-ins are discovered and sandboxed only once, when the singleton is first created, so
        /// files added later are not picked up.
        /// </summary>
        private VmwareResultProcessorLoader()
        {
            extensionObjects = PluginHelper.LoadPlugins<IVimVmwareResultProcessor>("*JobExtension.dll");

            log.InfoFormat("Found {0} VMware job extension plug-in(s):", extensionObjects.Count);
            foreach (var keyValuePair in extensionObjects)
            {
                log.InfoFormat("Module: {0} Type: {1}", keyValuePair.Key, keyValuePair.Value.ToString());
            }
        }

        /// <summary>
        /// Double-checked locking: the lock is taken only while no instance exists yet.
        /// </summary>
        public static VmwareResultProcessorLoader Instance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                            instance = new VmwareResultProcessorLoader();
                    }
                }
                return instance;
            }
        }

        #endregion


        /// <summary>
        /// For each loaded processor, the first result whose ModuleName equals the processor's key
        /// is passed on. Unlicensed modules are skipped unless this machine is an additional
        /// poller. A failing processor is logged so the others still run. Results for modules
        /// without a processor are ignored.
        /// </summary>
        public void DistributePollingResults(VmwareJobResultContext vimJobResultContext, List<VmwarePollingExtensionResult> results)
        {
            List<string> unlicensedModulesExtensions = VimLicenseManager.GetUnlicensedModulesExtension();

            foreach (KeyValuePair<string, IVimVmwareResultProcessor> extension in extensionObjects)
            {
                // The licence check is bypassed on additional pollers, which process every module.
                if (!RegistrySettings.IsAdditionalPoller() && unlicensedModulesExtensions.Contains(extension.Value.ModuleName))
                {
                    log.DebugFormat("Skipping processing for extension {0} because module {1} is ignored.", extension.Key, extension.Value.ModuleName);
                    continue;
                }

                VmwarePollingExtensionResult extensionResult = results.FirstOrDefault(r => r.ModuleName == extension.Key);
                if (extensionResult != null)
                {
                    try
                    {
                        extension.Value.ProcessPollingResult(vimJobResultContext, extensionResult);
                    }
                    catch (Exception ex)
                    {
                        log.Error(string.Format("Error when processing polling result for module '{0}'.", extension.Key), ex);
                    }
                }
                else
                {
                    // A missing result only produces a warning; the processor is not called.
                    log.WarnFormat("Can't find result for '{0}' module", extension.Key);
                }
            }
        }
    }
}
