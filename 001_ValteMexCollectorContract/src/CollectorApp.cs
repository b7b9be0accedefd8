using System;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Collector startup configuration.
    /// </summary>
    [Flags]
    public enum CollectorAppSetting
    {
        /// <summary>
        /// Starts the Poller application with all outer endpoints as a single process.
        /// </summary>
        Application_BusinessLayer = 0x1,

        /// <summary>
        /// Starts the Poller application with polling controller as a single process.
        /// </summary>
        Application_PollingController = 0x2,

        /// <summary>
        /// Starts the Poller application with polling controller and data processing as a single process.
        /// </summary>
        Application_DataProcessor = 0x4,

        /// <summary>
        /// Starts the Poller application with all outer endpoints as a single process.
        /// </summary>
        AllInOne = 0x100000 - 1
    }

    /// <summary>
    /// Represents the hosting facility and startup parameters of the application.
    /// </summary>
    public interface ICollectorApp
    {
        /// <summary>
        /// Gets the setting provided during the application startup.
        /// </summary>
        /// <value>The setting.</value>
        CollectorAppSetting Setting { get; }

        /// <summary>
        /// Raised by the host; extensions subscribe during Initialize.
        /// </summary>
        event EventHandler<EventArgs> Shutdown;

        event EventHandler<EventArgs> Startup;

        /// <summary>
        /// Resolves services shared by the hosting process.
        /// </summary>
        IHostServiceProvider Host { get; }
    }
}
