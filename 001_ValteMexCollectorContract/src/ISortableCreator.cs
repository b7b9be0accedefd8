/*
 * Declares a source of a set's entities in sorted order.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public interface ISortableCreator
    {
        IEnumerable<Entity> SortedEntities(IEntitySet entitySet);
    }
}
