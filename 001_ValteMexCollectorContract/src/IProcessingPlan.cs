/*
 * Declares a plan's processing pipeline stages for each job and the database commit of result
 * bags; the derived interface overloads the commit with a DB processing context.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public interface IProcessingPlan
    {
        IEnumerable<IDataProcessingStage> PipelineStages(IPollerJobInfo jobInfo);

        void CommitResultToDatabase(object customCollectionKey, IEnumerable<PropertyBag> bags);
    }

    public interface IProcessingPlan2 : IProcessingPlan
    {
        void CommitResultToDatabase(object customCollectionKey, IEnumerable<PropertyBag> bags, IDBProcessingContext context);
    }
}
