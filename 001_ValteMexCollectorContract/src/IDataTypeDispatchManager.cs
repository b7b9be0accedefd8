namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Manages the PropertyBag instances
    /// </summary>
    public interface IDataTypeDispatchManager
    {
        /// <summary>
        /// Creates the PropertyBag instance (through DataTypeFactory of concrete Dispatcher implementation
        /// </summary>
        /// <returns>Property bag instance</returns>
        PropertyBag CreatePropertyBag();

        /// <summary>
        /// Dispatches the PropertyBag for processing on all subscribed input queues
        /// </summary>
        /// <param name="dataType">bag type</param>
        /// <param name="bag">Property bag instance</param>
        void Publish(string dataType, PropertyBag bag);
    }
}
