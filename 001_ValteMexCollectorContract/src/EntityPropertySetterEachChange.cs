using System;

namespace ValteMex.Collector.Contract
{
    class EntityPropertySetterEachChange : IEntityPropertySetter
    {
        public bool NeedResolveChanges(Entity entity, EntityProperty property, Object value)
        {
            // Compares the property object itself, not its Value, with the given value.
            return !property.Equals(value);
        }
    }
}
