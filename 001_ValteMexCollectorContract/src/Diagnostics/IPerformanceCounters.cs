using System;
using System.Diagnostics;

namespace ValteMex.Collector.Contract.Diagnostics
{
    /// <summary>
    /// Represents set of performance counters.
    /// </summary>
    public interface IPerformanceCounters : IDisposable
    {
        /// <summary>
        /// Determines the performance counter category name.
        /// </summary>
        string CategoryName { get; }

        /// <summary>
        /// Determines the performance counter category instance name.
        /// </summary>
        string InstanceName { get; }

        /// <summary>
        /// Property to allow disable PerformanceCounters. This property must be set before Initialize method.
        /// </summary>
        bool Disabled { get; set; }
		
		/// <summary>
        /// Initializes instance of <see cref="IPerformanceCounters"/>.
        /// </summary>
        /// <param name="waitTimeout">Timeout to obtain exclusive mutex for performance counters.</param>
        /// <returns><c>true</c> if service is initialized;<c>false</c> if timeout occure.</returns>
        bool Initialize(TimeSpan waitTimeout);

        /// <summary>
        /// Initializes instance of <see cref="IPerformanceCounters"/>.
        /// </summary>
        /// <param name="waitTimeoutInMilliseconds">Timeout in ms to obtain exclusive mutex for performance counters.</param>
        /// <returns><c>true</c> if service is initialized;<c>false</c> if timeout occure.</returns>
        bool Initialize(int waitTimeoutInMilliseconds);

        /// <summary>
        /// Initializes instance of <see cref="IPerformanceCounters"/>.
        /// </summary>
        /// <returns><c>true</c> if service is initialized;<c>false</c> if timeout occure.</returns>
        bool Initialize();

        /// <summary>
        /// Initializes PerformanceCounters when FirstUsage occurred. It makes Performance Counters optional.
        /// Only in cases when any of methods Get... Set... (aka Work with PerformanceCounters) is called. Initialize method will be called  
        /// </summary>
        void InitializeWithFirstUsage();

        /// <summary>
        /// Decrements the counter by AtomicDecrement method.
        /// </summary>
        /// <param name="counterName">Name of the counter.</param>
        void Decrement(string counterName);

        /// <summary>
        /// Increments the specified counter by AtomicIncrement method.
        /// </summary>
        /// <param name="counterName">Name of the counter.</param>
        void Increment(string counterName);

        /// <summary>
        /// Increments the specified counter by value using AtomicChange method.
        /// </summary>
        /// <param name="counterName">Name of the counter.</param>
        /// <param name="value">The value to add to current counter value.</param>
        void IncrementBy(string counterName, long value);

        /// <summary>
        /// Sets the value of specified couter.
        /// </summary>
        /// <param name="counterName">Name of the counter.</param>
        /// <param name="value">The new value of counter.</param>
        void SetValue(string counterName, long value);

        /// <summary>
        /// Gets the value of specified couter.
        /// </summary>
        /// <param name="counterName">Name of the counter.</param>
        /// <returns>value of counter</returns>
        long GetValue(string counterName);        
    }

    /// <summary>
    /// Factory for <see cref="IPerformanceCounters"/>s.
    /// </summary>
    public interface IPerformanceCountersFactory
    {
        /// <summary>
        /// Creates instance of performance counters.
        /// </summary>
        /// <param name="categoryName">Counter category name.</param>
        /// <param name="definitions">Counter definitions.</param>
        /// <param name="instanceName">Collector instance name.</param>
        /// <param name="lifeTime">Counter lifetime (application / process)</param>
        /// <returns>Performance counters holder.</returns>
        IPerformanceCounters Create(string categoryName, CounterCreationDataCollection definitions, string instanceName, PerformanceCounterInstanceLifetime lifeTime);
    }
}
