/*
 * Gives polling plans a base class that leaves descriptions, polling updates and pipeline stages
 * abstract and returns DataContext.Empty for both per-engine contexts. The two-argument commit
 * does nothing by default. The three-argument commit forwards to it and drops the DB context. A
 * subclass that overrides only the two-argument form is therefore reached by either call, while
 * overriding the three-argument form bypasses the two-argument one unless it calls it.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public abstract class PollingPlan : IPollingPlan, IProcessingPlan2
    {
        public abstract IEnumerable<PollingDescription> PollingDescriptions(IPollingEngine engine);

        public abstract void UpdatePolling(IUpdatePollingContext context);

        public abstract IEnumerable<IDataProcessingStage> PipelineStages(IPollerJobInfo jobInfo);

        public virtual DataContext PollingContext(IPollingEngine engine)
        {
            return DataContext.Empty;
        }

        public virtual DataContext DataProcessingContext(IPollingEngine engine)
        {
            return DataContext.Empty;
        }

        public virtual void CommitResultToDatabase(object customCollectionKey, IEnumerable<PropertyBag> bags)
        {
        }

        public virtual void CommitResultToDatabase(object customCollectionKey, IEnumerable<PropertyBag> bags, IDBProcessingContext context)
        {
            CommitResultToDatabase(customCollectionKey, bags);
        }

        public const string COLLECTOR_JOB_STREAM_DEFAULT = "Collector.Job.Stream.Default";
    }
}
