namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Processing DB context
    /// </summary>
    public interface IDBProcessingContext : IHostServiceProvider
    {
        /// <summary>
        /// Creates the property bag.
        /// </summary>
        /// <returns>Property bag instance</returns>
        PropertyBag CreatePropertyBag();
    }
}
