namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents mechanism for forwarding of processing data flow.
    /// </summary>
    public interface IProcessingForwarder
    {
        /// <summary>
        /// Forwards the result to specified target plan for next processing.
        /// </summary>
        /// <param name="targetPollingPlanID">The target polling plan identifier.</param>
        /// <param name="result">The result from previous processing.</param>
        void Process(string targetPollingPlanID, PropertyBag result);
    }
}
