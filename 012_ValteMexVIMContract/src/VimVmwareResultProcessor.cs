using System;
using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    /// <summary>
    /// Implements serializable object expected by .net remoting
    /// use these object every time there is a need to expose an object across AppDomain
    /// boundary
    /// </summary>
    public abstract class VimVmwareResultProcessor : MarshalByRefObject, IVimVmwareResultProcessor
    {
        /// <summary>
        /// Module name.
        /// </summary>
        public abstract string ModuleName { get; }

        /// <summary>
        /// .Net remoting requires that object returns null lifetime
        /// </summary>
        /// <returns></returns>
        public override object InitializeLifetimeService()
        {
            // result object live forever - this has to be deleted by other software - WCF
            // complains with lifetime error
            return null;
        }
    
        /// <summary>
        /// Called with the full polling result after extensions have run.
        /// </summary>
        public abstract void ProcessPollingResult(VmwareJobResultContext vimJobResultContext, VmwarePollingExtensionResult result);

        public virtual IEnumerable<string> SupportedModules
        {
            // By default no modules are listed; subclasses override this to declare the ones they
            // handle.
            get { return new string[0]; }
        }
    }
}
