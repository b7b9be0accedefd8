using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// General interface for extension objects called by VIM Worker Job
    /// </summary>
    public interface IVimVmwareModuleExtension
    {
        /// <summary>
        /// Module name of the extension.
        /// </summary>
        string ModuleName { get; }

        /// <summary>
        /// Defines for which module passed to Poll method is relevant. Can be null or empty.
        /// </summary>
        IEnumerable<string> SupportedModules { get; }
    }
}
