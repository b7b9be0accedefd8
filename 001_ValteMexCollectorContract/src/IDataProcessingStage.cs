namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represent the processing stage.
    /// </summary>
    public interface IDataProcessingStage
    {
        /// <summary>
        /// Processes raw result from polling.
        /// </summary>
        /// <param name="bag">The bag keeping the polling results.</param>
        /// <param name="context">The polling preparation context including definition of entity, and more.</param>
        /// <returns>True if processing can be continued; if false, the pipeline stops processing data.</returns>
        bool Process(PropertyBag bag, IDataProcessingContext context);
    }
}
