/*
 * Contract for finding types by a string identifier, creating instances of them and listing the
 * types the factory knows.
 */
using System;
using System.Collections.Generic;

namespace ValteMex.Orion.Topology.Common.CodeStructures.ObjectTypeFactory
{
    public interface IObjectTypeFactory
    {
        object CreateObjectInstance(string typeIdentifier);

        Type GetObjectTypeByName(string typeIdentifier);

        IEnumerable<Type> GetObjectTypes();
    }
}
