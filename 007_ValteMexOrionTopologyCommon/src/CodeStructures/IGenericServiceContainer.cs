/*
 * Declares generic counterparts of IServiceContainer and IServiceProvider, where the type argument
 * itself is the key for adding, removing and resolving services.
 */
using System;
using System.ComponentModel.Design;

namespace ValteMex.Orion.Topology.Common.CodeStructures
{
    public interface IGenericServiceContainer : IServiceContainer, IGenericServiceProvider
    {
        void AddService<TServiceType>(TServiceType serviceInstance);
        void RemoveService<TServiceType>();
    }

    public interface IGenericServiceProvider : IServiceProvider
    {
        TService GetService<TService>();
    }
}
