using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Interface for reading entities.
    /// </summary>
    public interface IEntityManager
    {
        /// <summary>
        /// Gets entity for specified entity identifier.
        /// </summary>
        /// <param name="entityIdentifier">Entity identifier.</param>
        /// <returns><see cref="Entity"/> with unique identifier <paramref name="entityIdentifier"/> or null if no such entity exists.</returns>
        Entity GetEntity(string entityIdentifier);

        /// <summary>
        /// Gets entity for specified entity identifier.
        /// </summary>
        /// <param name="entityIdentitier">Entity identifier.</param>
        /// <returns><see cref="Entity"/> with unique identifier <paramref name="entityIdentitier"/> or null if no such entity exists.</returns>
        Entity TryGetEntity(string entityIdentitier);

        /// <summary>
        /// Gets the child entities of the entity with the specified identifier.
        /// </summary>
        List<Entity> GetChildEntities(string entityIdentitier);
    }
}
