namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Class that receives full job results.
    /// </summary>
    public interface IResultConsumer
    {
        /// <summary>
        /// Receives a complete job result bag.
        /// </summary>
        void OnProcessData(PropertyBag result);
    }
}
