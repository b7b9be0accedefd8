/*
 * Loads polling extensions from plug-in assemblies once and fans each job call out to all of them.
 * One lazily created instance holds the loaded dictionary. GetPolledEntities merges the extra
 * class descriptions from every extension. ExecutePollExtensions gathers one poll result per
 * extension that is not ignored. A failing extension is logged and skipped, so the others still
 * run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValteMex.Logging;

namespace ValteMex.VIM.Contract
{
    public sealed class VmwarePollingExtensionLoader
    {
        private static readonly Log log = new Log();

        #region Singleton

        /// <summary>
        /// This is volatile so that the unlocked null check in Instance sees a fully published
        /// reference.
        /// </summary>
        private static volatile VmwarePollingExtensionLoader instance;
        private static object syncRoot = new Object();

        private VmwarePollingExtensionLoader()
        {
            // Plug-ins are loaded only here. Nothing in this class reloads them, so assemblies
            // added later are not picked up.
            extensionObjects = PluginHelper.LoadPlugins<IVimVmwarePollingExtension>("*JobExtension.dll");
            
            log.InfoFormat("Found {0} VMware job extension plug-in(s):", extensionObjects.Count);

            foreach (var extensionObject in extensionObjects)
            {
                log.InfoFormat("Module: {0} Type: {1}", extensionObject.Key, extensionObject.Value.ToString());
            }
        }

        public static VmwarePollingExtensionLoader Instance
        {
            get 
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        // The second check ensures that when two threads pass the outer check,
                        // only the first one to take the lock constructs the loader.
                        if (instance == null)
                            instance = new VmwarePollingExtensionLoader();
                    }
                }

                return instance;
            }
        }

        #endregion

       /// <summary>
       /// The keys come from PluginHelper and are logged as the module. The catch blocks allow for
       /// a null key.
       /// </summary>
       private Dictionary<string, IVimVmwarePollingExtension> extensionObjects;

       public List<VMwareClassDescription> GetPolledEntities(VmwarePollingJobContext context)
       {
           List<VMwareClassDescription> result = new List<VMwareClassDescription>();

           foreach (var extension in extensionObjects)
           {
               try
               {
                   // A null return makes AddRange throw. That exception is caught below, so it is
                   // only logged.
                   result.AddRange(extension.Value.GetAdditionalProperties(context));
               }
               catch(Exception ex)
               {
                   if (extension.Key != null)
                   {
                       log.Error(string.Format("Can't load additional properties from extension assembly ({0}).", extension.Key), ex);
                   }
                   else
                   {
                       log.Error("Can't load additional properties from extension assembly (extension.Key is null).", ex);
                   }
               }
           }
           return result;
       }

       public List<VmwarePollingExtensionResult> ExecutePollExtensions(VmwarePollingJobContext context)
       {
           List<VmwarePollingExtensionResult> results = new List<VmwarePollingExtensionResult>();

           foreach (var extension in extensionObjects)
           {

               // The filter uses the extension's ModuleName, not the dictionary key. The context
               // is read outside the try, so its IgnoredModules must not be null.
               if (context.IgnoredModules.Contains(extension.Value.ModuleName))
               {
                   log.DebugFormat("Skiping poll for extenstion {0} because module {1} is ignored.", extension.Key, extension.Value.ModuleName);
                   continue;
               }

               try
               {
                   // A null returned by Poll is added unchanged.
                   results.Add(extension.Value.Poll(context));
               }
               catch (Exception ex)
               {
                   if (extension.Key != null)
                   {
                       log.Error(string.Format("Can't execute Poll() method in extension assembly ({0}).", extension.Key), ex);
                   }
                   else
                   {
                       log.Error("Can't execute Poll() method in extension assembly (extension.Key is null).", ex);
                   }
               }
           }

           // The list can hold fewer entries than there are extensions, and it does not say which
           // ones failed or were skipped.
           return results;
       }
    }
}
