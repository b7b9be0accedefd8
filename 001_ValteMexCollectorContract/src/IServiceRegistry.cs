namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents a container that provides resolution of requested services.
    /// </summary>
    public interface IServiceRegistry
    {
        /// <summary>
        /// Adds the service to the colecttion of available services.
        /// </summary>
        /// <typeparam name="T">Type of service</typeparam>
        /// <param name="service">Service that is registered under type T.</param>
        void AddService<T>(T service);

        /// <summary>
        /// Adds the service to the colecttion of available services.
        /// </summary>
        /// <typeparam name="T">Type of service</typeparam>
        /// <param name="service">Service that is registered under type T.</param>
        /// <param name="updateRegistrationWhenRegistered">Use service as the provider of its own service, e.g. if the service implements both IService and ISomethingElse interface, both service endpoints can be replaced with new implementation</param>
        void AddService<T>(T service, bool updateRegistrationWhenRegistered);
    }
}
