/*
 * Stands in front of a loaded extension instance, usually a proxy into its sandbox domain, and
 * exposes all three extension interfaces no matter which of them the instance implements. Calls
 * for an interface the instance lacks return neutral values: an empty list, an empty result, or
 * nothing at all. PluginHelper stores these wrappers as the dictionary values.
 */
using System.Collections.Generic;
using System.Runtime.Remoting;

namespace ValteMex.VIM.Contract
{
    public class VimVmwareModuleExtensionWrapper : IVimVmwarePollingExtension, IVimVmwareResultProcessor, IVimVmwareModuleExtension
    {
        private readonly IVimVmwareModuleExtension _extensionProxy;

        /// <summary>
        /// extensionProxy is whatever PluginHelper unwrapped from the sandbox domain; the wrapper
        /// only forwards calls to it.
        /// </summary>
        public VimVmwareModuleExtensionWrapper(IVimVmwareModuleExtension extensionProxy)
        {
            _extensionProxy = extensionProxy;
        }

        public string ModuleName
        {
            get { return _extensionProxy.ModuleName; }
        }

        public IEnumerable<string> SupportedModules
        {
            get
            {
                try
                {
                    return _extensionProxy.SupportedModules;
                }
                catch (RemotingException)
                {
                    return new string[0];
                }
            }
        }

        /// <summary>
        /// Does nothing when the wrapped instance is not a result processor.
        /// </summary>
        public void ProcessPollingResult(VmwareJobResultContext vimJobResultContext, VmwarePollingExtensionResult result)
        {
            IVimVmwareResultProcessor processor = _extensionProxy as IVimVmwareResultProcessor;
            if (processor != null)
            {
                processor.ProcessPollingResult(vimJobResultContext, result);
            }
        }

        public List<VMwareClassDescription> GetAdditionalProperties(VmwarePollingJobContext context)
        {
            IVimVmwarePollingExtension pollingExtension = _extensionProxy as IVimVmwarePollingExtension;
            if (pollingExtension != null)
            {
                return pollingExtension.GetAdditionalProperties(context);
            }
            return new List<VMwareClassDescription>();
        }

        public VmwarePollingExtensionResult Poll(VmwarePollingJobContext context)
        {
            IVimVmwarePollingExtension pollingExtension = _extensionProxy as IVimVmwarePollingExtension;
            if (pollingExtension != null)
            {
                return pollingExtension.Poll(context);
            }
            // The fallback result has neither a module name nor data, so DistributePollingResults
            // cannot match it to any module.
            return new VmwarePollingExtensionResult();
        }
    }
}
