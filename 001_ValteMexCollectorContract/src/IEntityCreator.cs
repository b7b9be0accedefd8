/*
 * Supplies entities for each polling engine and syncs single entities; the derived interface adds
 * an engine-specific licensing cap and a remote-engine licensing check.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public interface IEntityCreator
    {
        IEnumerable<Entity> Entities(IPollingEngine engine);

        int MaxLicensedEntities { get; }

        void SyncEntity(Entity entity, ISyncEntityContext context);
    }

    public interface IEntityCreator2 : IEntityCreator
    {
        int GetMaxLicensedEntities(IPollingEngine engine);

        bool IsLicensedForRemoteEngine();
    }
}
