/*
 * Extends the processing plan with polling and data-processing contexts for each engine, the
 * polling descriptions for each engine, and a polling-update hook.
 */
using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    public interface IPollingPlan: IProcessingPlan
    {
        DataContext PollingContext(IPollingEngine engine);

        DataContext DataProcessingContext(IPollingEngine engine);

        IEnumerable<PollingDescription> PollingDescriptions(IPollingEngine engine);

        void UpdatePolling(IUpdatePollingContext context);
    }
}
