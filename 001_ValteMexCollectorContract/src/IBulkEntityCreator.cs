/*
 * Declares batch entity syncing, where each entity is paired with its own sync context; the
 * derived interface adds batch updates without a context.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public interface IBulkEntityCreator
    {
        void SyncEntities(IEnumerable<(Entity entity, ISyncEntityContext context)> entities);
    }

    public interface IBulkEntityCreator2 : IBulkEntityCreator
    {
        void UpdateEntities(IEnumerable<Entity> entities);
    }
}
