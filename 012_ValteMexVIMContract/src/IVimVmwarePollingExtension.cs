using System;
using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// General interface for extension objects called by VIM Worker Job
    /// </summary>
    public interface IVimVmwarePollingExtension : IVimVmwareModuleExtension
    {
        /// <summary>
        /// Poll method executed by VIM Worker Job
        /// </summary>
        /// <param name="context">Wrapping up all system information including Properties, Tasks, a Environment</param>
        /// <returns>Result containing entities and metrics which then get stored into the DB</returns>
        VmwarePollingExtensionResult Poll(VmwarePollingJobContext context);

        /// <summary>
        /// Extra class descriptions the extension wants polled; the loader merges these from all
        /// extensions.
        /// </summary>
        List<VMwareClassDescription> GetAdditionalProperties(VmwarePollingJobContext context);
    }
}
