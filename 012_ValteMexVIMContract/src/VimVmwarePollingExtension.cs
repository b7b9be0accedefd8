/*
 * Base class for polling extensions. Deriving from MarshalByRefObject lets an instance created in
 * a sandbox domain be used through a proxy from the host domain. The additional properties to poll
 * are worked out from the entity types a subclass returns from GetPolledEntities.
 */
using System;
using System.Collections.Generic;

namespace ValteMex.VIM.Contract
{
    public abstract class VimVmwarePollingExtension : MarshalByRefObject, IVimVmwarePollingExtension
    {
        #region IVimVmwareModuleExtension Members
        public abstract string ModuleName { get; }
        public abstract VmwarePollingExtensionResult Poll(VmwarePollingJobContext context);

        /// <summary>
        /// A null lease gives the remoted object an unlimited lifetime, so its proxy stays valid
        /// for as long as the domain is loaded.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public virtual IEnumerable<string> SupportedModules
        {
            get { return new string[0]; }
        }

        /// <summary>
        /// Returning null, the default, means no additional properties are requested.
        /// </summary>
        public virtual Type[] GetPolledEntities()
        {
            return null;
        }
        #endregion

        #region IVimVmwarePollingExtension Members
        /// <summary>
        /// Builds one description per polled entity type for the job's API version. Each type must
        /// carry a ClassName attribute, otherwise the VMwareClassDescription constructor throws.
        /// </summary>
        public List<VMwareClassDescription> GetAdditionalProperties(VmwarePollingJobContext context)
        {
            List<VMwareClassDescription> descriptions = new List<VMwareClassDescription>();

            Type[] types = GetPolledEntities();
            if (types != null)
            {
                foreach (var type in types)
                {
                    descriptions.Add(new VMwareClassDescription(type, context.ApiVersion));
                }
            }

            return descriptions;
        }
        #endregion
    }
}
