namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents a container that provides resolution of requested services.
    /// </summary>
    public interface IHostServiceProvider
    {
        /// <summary>
        /// Gets the service.
        /// </summary>
        /// <typeparam name="T">Type of service.</typeparam>
        /// <returns>Service that matches the requested type or <c>null</c> is such service is not registered.</returns>
        T GetHostService<T>();
    }
}
