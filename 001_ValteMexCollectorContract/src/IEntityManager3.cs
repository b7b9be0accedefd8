using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Adds enumeration of every stored entity.
    /// </summary>
    public interface IEntityManager3 : IEntityManager2
    {
        /// <summary>
        /// Gets collection of all entities.
        /// </summary>
        IEnumerable<Entity> Entities { get; }
    }
}
