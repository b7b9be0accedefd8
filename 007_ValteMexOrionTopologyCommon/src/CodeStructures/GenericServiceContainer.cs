/*
 * Lets callers add, remove and resolve services by generic type argument; each method forwards
 * typeof(T) as the key to the inherited ServiceContainer.
 */
using System.ComponentModel.Design;

namespace ValteMex.Orion.Topology.Common.CodeStructures
{
    public class GenericServiceContainer : ServiceContainer, IGenericServiceContainer
    {
        #region IGenericServiceContainer Members

        public void AddService<T>(T service)
        {
            AddService(typeof(T), service);
        }

        public void RemoveService<T>()
        {
            RemoveService(typeof(T));
        }

        #endregion

        #region IGenericServiceProvider Members

        public T GetService<T>()
        {
            // An unregistered service gives null when T is a reference type, and a registered
            // object of another type makes the cast throw InvalidCastException.
            return (T)GetService(typeof (T));
        }

        public bool HasService<T>()
        {
            return GetService(typeof (T)) != null;
        }
        #endregion
    }
}
