namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Interface for reading and updating entities.
    /// </summary>
    public interface IEntityManager2 : IEntityManager
    {
        /// <summary>
        /// Updates the entity properties in entity storage.
        /// If the <paramref name="entity"/> doesn't exist in the storage it will not be created.
        /// </summary>
        /// <param name="entity">Entity to be updated.</param>
        /// <returns><c>true</c> if entity was updated; <c>false</c> if entity was not updated because it doesn't exit.</returns>
        bool UpdateEntity(Entity entity);

        /// <summary>
        /// Removes the entity from entity storage. Entity is identified by its unique identifier.
        /// </summary>
        /// <param name="entityIdentifier">Unique identification of entity to be removed from storage.</param>
        bool RemoveEntity(string entityIdentifier);
    }
}
