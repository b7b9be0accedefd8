/*
 * Builds objects from string identifiers: it asks an IObjectTypeProvider for the matching type and
 * calls that type's parameterless constructor through Activator. Each closed generic subclass gets
 * its own static singleton, created on the first call to _GetInstance under a lock. TFactoryType
 * must have a public parameterless constructor, which must then pass a provider to the protected
 * base constructor.
 */
using System;
using System.Collections.Generic;
using ValteMex.Logging;

namespace ValteMex.Orion.Topology.Common.CodeStructures.ObjectTypeFactory
{
    public abstract class ObjectTypeFactoryBase<TFactoryType> 
        : IObjectTypeFactory
        where TFactoryType : IObjectTypeFactory, new()
    {
        private readonly IObjectTypeProvider _typeProvider;
        private static IObjectTypeFactory _instance;

        protected static IObjectTypeFactory _GetInstance()
        {
            // Double-checked creation: the outer test skips the lock once the instance exists, and
            // the inner test stops two threads that both passed the outer test from each creating
            // one.
            if (_instance == null)
            lock (_instanceLock)
                if (_instance == null)
                    return _instance = new TFactoryType();
            return _instance;
        }

        protected ObjectTypeFactoryBase(IObjectTypeProvider provider)
        {
            if (provider == null)
                throw new ArgumentNullException("provider");
            _typeProvider = provider;
        }

        public object CreateObjectInstance(string typeIdentifier)
        {
            // Null or empty identifiers return null without logging; only a non-empty identifier
            // with no match is logged as an error.
            if (string.IsNullOrEmpty(typeIdentifier))
                return null;

            var foundType = _typeProvider.LookupType(typeIdentifier);
            if (foundType != null)
                return Activator.CreateInstance(foundType);
            _log.ErrorFormat("Unable to find type identifier '{0}' in list of {1} known types", 
                typeIdentifier, typeof (TFactoryType).FullName);
            return null;
        }

        public Type GetObjectTypeByName(string typeIdentifier)
        {
            if (!string.IsNullOrEmpty(typeIdentifier))
                return _typeProvider.LookupType(typeIdentifier);
            return null;
        }

        public IEnumerable<Type> GetObjectTypes()
        {
            return _typeProvider.GetObjectTypes();
        }

        private static readonly Log _log = new Log();
        private static object _instanceLock = new object();
    }
}
