/*
 * Contract for mapping string identifiers to types and listing the registered types.
 */
using System;
using System.Collections.Generic;

namespace ValteMex.Orion.Topology.Common.CodeStructures.ObjectTypeFactory
{
    public interface IObjectTypeProvider
    {
        Type LookupType(string typeIdentifier);
        IEnumerable<Type> GetObjectTypes();
    }
}
