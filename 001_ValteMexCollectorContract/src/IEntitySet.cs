using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents a hierarchical collection of entities created by the IEntityCreator.
    /// </summary>
    public interface IEntitySet
    {
        /// <summary>
        /// Gets the identifier of the entity creator.
        /// </summary>
        string EntityCreatorID { get; }

        /// <summary>
        /// Gets the prefix of the entities within this collection.
        /// </summary>
        string EntityPrefix { get; }

        /// <summary>
        /// <inheritdoc cref="IEntityCreator" />
        /// </summary>
        IEntityCreator EntityCreator { get; }

        /// <summary>
        /// Gets the entities in this collection.
        /// </summary>
        IEnumerable<Entity> Entities { get; }

        /// <summary>
        /// Gets the child collections in this hierarchy. Can be empty.
        /// </summary>
        /// <remarks>Each child represents an entity segment.</remarks>
        IEnumerable<IEntitySet> Children { get; }
    }
}
