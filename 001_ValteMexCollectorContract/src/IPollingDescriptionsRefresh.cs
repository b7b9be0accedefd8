namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents the manager that is capable to provide the output define which polling description needs to be refreshed.
    /// </summary>
    public interface IPollingDescriptionsRefresh
    {
        /// <summary>
        /// Returns a list of polling description ids which must be executed outside regular polling schedule.
        /// </summary>
        /// <returns>The ids from polling descriptions</returns>
        string[] PollingDescriptionsSources();
    }
}
