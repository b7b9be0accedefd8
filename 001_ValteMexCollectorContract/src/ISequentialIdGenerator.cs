namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Provides method to get next specified sequence identifier.
    /// </summary>
    public interface ISequentialIdGenerator
    {
        /// <summary>
        /// Trying to get the next identifier for specified sequence.
        /// </summary>
        /// <param name="sequenceName">Name of the sequence</param>
        /// <returns>Next id for requested id.</returns>
        bool TryGetNextId(string sequenceName, out long nextId);
    }
}
