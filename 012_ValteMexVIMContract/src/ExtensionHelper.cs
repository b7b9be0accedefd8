/*
 * Gathers every extension found in files matching *JobExtension.dll and returns the loader's
 * wrappers as a flat list, dropping their module-name keys.
 */
using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    public static class ExtensionHelper
    {
        public static List<IVimVmwareModuleExtension> GetExtensionModules()
        {
            List<IVimVmwareModuleExtension> result = new List<IVimVmwareModuleExtension>();

            var extensions = PluginHelper.LoadPlugins<IVimVmwareResultProcessor>("*JobExtension.dll");
            foreach (var extension in extensions)
            {
                result.Add(extension.Value);
            }

            return result;
        }
    }
}
