/*
 * Lists the fields a job condition can refer to, with explicit values 1 through 9, so
 * default(JobConditionField), which is 0, names no field.
 */
namespace ValteMex.Collector.Contract
{
    public enum JobConditionField
    {
        PollingPlanID = 1,
        DescriptionID = 2,
        PollingDescription = 3,
        EntityIdentifier = 4,
        JobKey = 5,
        JobType = 6,
        DeltaExecution = 7,
        Tag = 8,
        WorkWithExistingJobs = 9
    }
}
