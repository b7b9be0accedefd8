namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents Polling Engine.
    /// </summary>
    public interface IPollingEngine
    {
        /// <summary>
        /// Implemented by PollingEngine, whose constructor rejects an empty HostName or IPAddress.
        /// </summary>
        int ID { get; set; }
        string HostName { get; set; }
        string IPAddress { get; set; }
        bool IsRemote { get; set; }
    }

    /// <summary>
    /// Represents Polling Engine with support of licensing.
    /// </summary>
    public interface IPollingEngine2 : IPollingEngine
    {
        /// <summary>
        /// Polling engine is free or licensed.
        /// </summary>
        bool IsFree { get; set; }
    }
}
