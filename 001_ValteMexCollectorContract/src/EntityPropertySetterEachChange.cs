/*
 * Requests change resolution whenever the supplied value differs from the property's current
 * value.
 */
using System;

namespace ValteMex.Collector.Contract
{
    class EntityPropertySetterEachChange : IEntityPropertySetter
    {
        public bool NeedResolveChanges(Entity entity, EntityProperty property, Object value)
        {
            return !property.EqualValue(value);
        }
    }
}
