namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Handles setting of entity properties.
    /// </summary>
    internal interface IEntityPropertySetter
    {
        /// <summary>
        /// Determines whether the new property value is significant, and therefore whether it needs to be resolved.
        /// </summary>
        /// <param name="entity">the owner of the entity property</param>
        /// <param name="property">entity property</param>
        /// <param name="value">new property value</param>
        /// <returns>true if the <paramref name="value"/> differs from the current property value of the <paramref name="entity"/>.</returns>
        bool NeedResolveChanges(Entity entity, EntityProperty property, object value);
    }
}
