namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents generic service that can be hosted by the Poller application.
    /// </summary>
    public interface IService
    {
        /// <summary>
        /// Performs hosted service start. This method can be blocking or non-blocking, the poller does not depend on the service core type.
        /// </summary>
        void Start();

        /// <summary>
        /// Performs the hosted service stop. This method can be blocking or ton-blocking, the poller does not depend on the service core type.
        /// </summary>
        void Stop();
    }

    /// <summary>
    /// Adds a name and status for monitoring hosted services.
    /// </summary>
    public interface IService2 : IService
    {
        /// <summary>
        /// Return service name.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Return service status.
        /// </summary>
        ServiceStatus Status { get; }
    }
}
