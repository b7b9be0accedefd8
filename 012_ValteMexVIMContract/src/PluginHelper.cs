/*
 * Finds extension assemblies on disk, starts each matching type in its own application domain, and
 * returns wrappers keyed by module name. LoadPlugins drives the flow. GetAssemblyNames finds the
 * candidate files, and Assembly.LoadFrom opens each one in the current domain so its types can be
 * inspected. For each type assignable to T, CreateDomain builds a sandbox whose base directory
 * comes from the assembly's location and whose configuration file comes from GetConfigurationFile
 * and the type's ExtensionSettingsAttribute. The instance is created inside that sandbox and
 * reached through whatever Unwrap returns. The static constructor hooks Resolver onto the current
 * domain's AssemblyResolve event, so dependency lookups from these loads can fall back on
 * Resolver's search.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security.Policy;
using System.Reflection;
using ValteMex.Logging;
using System.Runtime.Remoting;
using System.Globalization;

namespace ValteMex.VIM.Contract
{
    static class PluginHelper
    {
        private static readonly Log log = new Log();
        /// <summary>
        /// Runs once before the first use of PluginHelper, so the resolver is in place before any
        /// plug-in assembly is loaded.
        /// </summary>
        static PluginHelper()
        {
            AppDomain.CurrentDomain.AssemblyResolve += Resolver.AssemblyResolve;
        }

        /// <summary>
        /// Picks the sandbox configuration path, taking the first hit in this order: configFileName
        /// as given (relative to the working directory), then the same file name in the assembly's
        /// directory, then a recursive search under that directory's parent. If there is no hit, or
        /// a lookup throws, the default is the assembly path plus ".config". For example,
        /// C:\x\Foo.JobExtension.dll gives C:\x\Foo.JobExtension.dll.config.
        /// </summary>
        private static string GetConfigurationFile(string assemblyName, string directoryName, string configFileName)
        {
            string configName = assemblyName + ".config";

            // With no configured name, the default path is returned without touching the file
            // system.
            if (!String.IsNullOrEmpty(configFileName))
            {
                try
                {
                    FileInfo info = new FileInfo(configFileName);
                    if (info.Exists)
                    {
                        configName = info.FullName;
                    }
                    else
                    {
                        info = new FileInfo(Path.Combine(directoryName, info.Name));

                        if (info.Exists)
                        {
                            configName = info.FullName;
                        }
                        else
                        {
                            // The recursive search covers sibling directories as well, so a file
                            // with the same name elsewhere under the parent can be picked; the
                            // first entry returned wins.
                            DirectoryInfo searchDirInfo = new DirectoryInfo(directoryName);
                            FileInfo[] infos = searchDirInfo.Parent.GetFiles(configFileName, SearchOption.AllDirectories);
                            if (infos != null && infos.Length > 0)
                            {
                                configName = infos[0].FullName;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failed lookup is only logged; configName keeps whatever value it had
                    // reached, normally the default.
                    log.Error(String.Format("Can't find configuration file '{0}'", configFileName), ex);
                }
            }
            return configName;
        }

        /// <summary>
        /// Builds an isolated domain named after the type's full name. Its probing root and private
        /// bin path are both the plug-in's own directory, so the plug-in's dependencies are looked
        /// up next to it.
        /// </summary>
        public static AppDomain CreateDomain(Type type, string assemblyName, string configFileName)
        {
            string directoryName = Path.GetDirectoryName(assemblyName);

            string configName = "";

            configName = GetConfigurationFile(assemblyName, directoryName, configFileName);

            AppDomainSetup ads = new AppDomainSetup();
            ads.ApplicationName = type.FullName;
            ads.ApplicationBase = directoryName;
            ads.PrivateBinPath = directoryName;
            if (!String.IsNullOrEmpty(configName))
            {
                ads.ConfigurationFile = configName;
            }
            string domainName = string.Format("domain-{0}", type.FullName);

            // The new domain gets evidence built from the current domain's evidence.
            Evidence e = new Evidence(AppDomain.CurrentDomain.Evidence);

            return AppDomain.CreateDomain(domainName, e, ads);
        }

        /// <summary>
        /// Lists full paths of files matching searchPattern anywhere below the parent of the
        /// directory that holds this assembly. For example, if this assembly is in C:\App\bin, the
        /// search covers C:\App and all its subdirectories.
        /// </summary>
        public static List<string> GetAssemblyNames(string searchPattern)
        {
            try
            {
                // CodeBase is a URI, so it goes through Uri.LocalPath to become a file system
                // path.
                var codeBase = new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase);

                var searchDirInfo = new DirectoryInfo(Path.GetDirectoryName(codeBase.LocalPath));
                var assemblyNames = searchDirInfo.Parent.GetFiles(searchPattern, SearchOption.AllDirectories)
                    .Select(f => f.FullName)
                    .ToList();
                return assemblyNames;
            }
            catch (Exception ex)
            {
                log.Error("Error during loading extension assemblies.", ex);
                // Any failure gives an empty list, so LoadPlugins simply loads nothing.
                return new List<string>();
            }
        }

        /// <summary>
        /// Returns one wrapper per distinct module name. The dictionary key is that name as
        /// reported by the sandboxed instance.
        /// </summary>
        public static Dictionary<string, T> LoadPlugins<T>(string searchPattern) where T : IVimVmwareModuleExtension
        {
            log.DebugFormat("Loading plugins for type {0}", typeof (T).FullName);
            Dictionary<string, T> extensions = new Dictionary<string, T>();

            var assemblyNames = GetAssemblyNames(searchPattern);
            foreach (var assemblyName in assemblyNames)
            {
                try
                {                    
                    // Loading into the current domain is used for reflection over the types; the
                    // live instance is created separately inside the sandbox.
                    Assembly assem = Assembly.LoadFrom(assemblyName);
                    // An exception anywhere in this loop, including the rethrow below, abandons
                    // the remaining types of this assembly and moves on to the next file.
                    foreach (Type type in assem.GetTypes())
                    {
                        // Declared inside the loop, so every matching type gets a domain of its
                        // own.
                        AppDomain sandboxDomain = null;

                        if (typeof(T).IsAssignableFrom(type))
                        {
                            log.DebugFormat("Found type {0}...", type.FullName);

                            #region Create Domain

                            if (sandboxDomain == null)
                            {
                                string configName = null;
                                // Inherited attributes count too. Only the first
                                // ExtensionSettingsAttribute found is used.
                                object[] attribs = type.GetCustomAttributes(typeof(ExtensionSettingsAttribute), true);
                                if (attribs != null && attribs.Length > 0)
                                {
                                    configName = ((ExtensionSettingsAttribute)attribs[0]).ConfigurationFile;
                                }
                                
                                
                                // Create new Sandbox
                                sandboxDomain = CreateDomain(type, assemblyName, configName);

                                log.DebugFormat("New app domain created for type {0}. AppDomainName = {1}; AppDomainConfigFile = {2}",
                                                type.FullName,
                                                sandboxDomain.FriendlyName,
                                                sandboxDomain.SetupInformation.ConfigurationFile);
                            }
                            #endregion
                            
                            object extensionObj;
                            try
                            {
                                // CreateInstanceFrom loads the assembly by path inside the sandbox
                                // and creates the type there by its full name.
                                ObjectHandle handle = sandboxDomain.CreateInstanceFrom(assemblyName,
                                                                                       type.FullName);
                                extensionObj = handle.Unwrap();
                            }
                            catch
                            {
                                // The sandbox is unloaded before rethrowing, so a failed creation
                                // leaves no domain behind.
                                AppDomain.Unload(sandboxDomain);
                                throw;
                            }
                            // An object that does not turn out to be a T is discarded together
                            // with its domain.
                            if (extensionObj != null && extensionObj is T)
                            {
                                T extension = (T) extensionObj;
                                // The wrapper passes calls on to the proxy and shields callers
                                // from missing interfaces. It also supplies ModuleName, so the key
                                // comes from the sandboxed instance.
                                VimVmwareModuleExtensionWrapper wrapper = new VimVmwareModuleExtensionWrapper(extension);

                                // When two types report the same module name, the first one loaded
                                // wins and the later one's domain is unloaded.
                                if (!extensions.ContainsKey(wrapper.ModuleName))
                                {
                                    // The wrapper implements every extension interface, so the
                                    // cast back to T works for the interface types used as T.
                                    extensions.Add(wrapper.ModuleName, (T)(IVimVmwareModuleExtension)wrapper);
                                }
                                else
                                {
                                    log.ErrorFormat("Result processor object for module '{0}' is already loaded.", extension.ModuleName);
                                    AppDomain.Unload(sandboxDomain);
                                }
                            }
                            else
                            {
                                AppDomain.Unload(sandboxDomain);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // One faulty assembly is logged and skipped; the rest are still loaded.
                    log.Error("Error during loading extension assemblies.", ex);
                }
            }
            return extensions;
        }
    }


    /// <summary>
    /// Fallback lookup for assemblies the runtime cannot find on its own, hooked to the current
    /// domain by PluginHelper.
    /// </summary>
    internal static class Resolver
    {
        private static readonly Log log = new Log();
        internal static string GetAssemblyName(Assembly assembly, string loadPath)
        {
            string path = string.Format(CultureInfo.InvariantCulture, "\"{0}\"", assembly.FullName);
            string location = assembly.Location;
            if (location != loadPath)
            {
                path += string.Format(CultureInfo.InvariantCulture, "@\"{0}\"", location);
            }
            return path;
        }

        /// <summary>
        /// Loads from the absolute form of the given path. Any exception becomes false with a null
        /// assembly, so callers can keep probing.
        /// </summary>
        internal static bool TryAssemblyResolve(string assemblyName, out Assembly assembly)
        {
            try
            {
                assembly = Assembly.LoadFrom(Path.GetFullPath(assemblyName));
                return true;
            }
            catch
            {
                assembly = null;
                return false;
            }
        }

        /// <summary>
        /// Resolves a request in three stages: an assembly already loaded in this domain with the
        /// same simple name, then args.Name treated as an existing file path, then a recursive
        /// search for &lt;name&gt;.dll under each private bin path, plus the base directory when no
        /// probe setting is present. Returning null tells the runtime that nothing was found.
        /// </summary>
        internal static Assembly AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                var shortName = args.Name.Split(new[] { ',' }).First();
                var shortFileName = shortName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
                    ? Path.GetFileNameWithoutExtension(shortName)
                    : shortName;

                if (!String.IsNullOrEmpty(shortFileName))
                {
                    foreach (var currentAssembly in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        if (currentAssembly.GetName().Name == shortFileName)
                        {
                            return currentAssembly;
                        }
                    }
                }

                // The file to search for always ends in .dll: "Foo.Bar" becomes "Foo.Bar.dll", and
                // "Foo.dll" stays as it is.
                var dllFileName = shortName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
                    ? shortName
                    : shortName + ".dll";

                Assembly assembly;
                if (File.Exists(args.Name) && TryAssemblyResolve(args.Name, out assembly))
                {
                    return assembly;
                }

                // PrivateBinPath may hold several directories separated by semicolons; blank
                // entries are filtered out below.
                var privateBinPaths = (AppDomain.CurrentDomain.SetupInformation.PrivateBinPath ?? string.Empty).Split(';').ToList();
                if (AppDomain.CurrentDomain.SetupInformation.PrivateBinPathProbe == null)
                {
                    privateBinPaths.Add(AppDomain.CurrentDomain.BaseDirectory);
                }

                foreach (var dir in privateBinPaths.Where(dir => !string.IsNullOrWhiteSpace(dir)))
                {
                    // The first matching file that loads successfully is returned; files that fail
                    // to load are skipped.
                    foreach (var fileName in Directory.GetFiles(dir, dllFileName, SearchOption.AllDirectories))
                    {
                        if (TryAssemblyResolve(fileName, out assembly))
                            return assembly;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors here are logged rather than thrown, so a failed resolve ends as an
                // ordinary load failure.
                log.Error(ex);
            }
            return null;
        }
    }
}
