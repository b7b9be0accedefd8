/*
 * Keeps a case-insensitive map from identifier to type for concrete types in the AppDomain that a
 * subclass accepts. The constructor subscribes to AssemblyLoad before scanning the assemblies
 * already loaded, so assemblies loaded later are still picked up; one that loads during that scan
 * may be scanned twice, which only rewrites the same entries. Subclasses supply IsSupportedType as
 * the filter and GetTypeIdentifier as the key. Both are called from this constructor, before the
 * subclass constructor body runs, so fields that body assigns are still unset when they run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ValteMex.Logging;

namespace ValteMex.Orion.Topology.Common.CodeStructures.ObjectTypeFactory
{
    public abstract class ObjectTypeProviderBase : IObjectTypeProvider
    {
        /// <summary>
        /// OrdinalIgnoreCase makes identifiers that differ only in case share one entry, and the
        /// type scanned later replaces the earlier one.
        /// </summary>
        private readonly Dictionary<string, Type> _knownTypes = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
        private readonly object _knownTypesLock = new object();

        protected abstract string GetTypeIdentifier(Type type);
        protected abstract bool IsSupportedType(Type type);

        protected ObjectTypeProviderBase()
        {
            AppDomain.CurrentDomain.AssemblyLoad += CurrentDomainAssemblyLoad;
            _log.Debug("AssemblyLoad event registered");

            // Load types from the assemblies that are already loaded
            var availableAssemblies = AppDomain.CurrentDomain.GetAssemblies();
            foreach (var assembly in availableAssemblies)
            {
                LoadTypesFromAssembly(assembly);
            }
        }

        internal void LoadTypesFromAssembly(Assembly assembly)
        {
            if (assembly == null)
                throw new ArgumentNullException("assembly");

            IEnumerable<Type> typesToLoad;
            try
            {
                // get list of all types in the assembly
                typesToLoad = assembly.GetTypes();
                _log.VerboseFormat("Types from '{0}' loaded", assembly.FullName);
            }
            catch (ReflectionTypeLoadException rtlex)
            {
                foreach (var exc in rtlex.LoaderExceptions)
                    _log.Verbose(string.Format("Unable to load all types from '{0}'", assembly.FullName), exc);
                // On a partial load the types that did resolve are kept; null entries stand for
                // the ones that failed.
                var loadedTypes = rtlex.Types.Where(t => t != null).ToList();
                if (loadedTypes.Count > 0)
                    typesToLoad = loadedTypes;
                else
                    return;
            }
            catch (System.IO.FileNotFoundException fnfex)
            {
                _log.Verbose(fnfex.Message);
                return;
            }
            catch (Exception ex)
            {
                _log.Error(string.Format("Unable to load types from '{0}'", assembly.FullName), ex);
                return;
            }

            foreach (var type in typesToLoad)
            {
                try
                {
                    // skip abstract classes
                    if (type.IsAbstract)
                        continue;

                    if (IsSupportedType(type))
                    {
                        // check if type has parameter-less constructor 
                        if (type.GetConstructor(Type.EmptyTypes) == null)
                            continue;

                        var identifier = GetTypeIdentifier(type);
                        lock (_knownTypesLock)
                        {
                            _knownTypes[identifier] = type;
                        }
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Unable to add type to factory, Type = '{0}'", type.FullName), ex);
                }
            }
        }

        private void CurrentDomainAssemblyLoad(object sender, AssemblyLoadEventArgs args)
        {
            _log.DebugFormat("Loaded assembly detected, FullName = '{0}'", args.LoadedAssembly.FullName);
            LoadTypesFromAssembly(args.LoadedAssembly);
        }

        public IEnumerable<Type> GetObjectTypes()
        {
            lock (_knownTypesLock)
                return new List<Type>(_knownTypes.Values);
        }

        public Type LookupType(string typeIdentifier)
        {
            lock (_knownTypesLock)
            {
                Type foundType;
                // TryGetValue throws ArgumentNullException for a null identifier; the factory
                // filters out null and empty identifiers before calling.
                return (_knownTypes.TryGetValue(typeIdentifier, out foundType) ? foundType : null);
            }
        }

        private static readonly Log _log = new Log();
    }
}
