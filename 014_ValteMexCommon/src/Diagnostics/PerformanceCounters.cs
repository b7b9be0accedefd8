using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Threading;
using ValteMex.Logging;

namespace ValteMex.Common.Diagnostics
{
	/// <summary>
	/// A set of performance counters of one category, written under one instance name (a multi-instance
	/// category). The category is created with its counters when it does not exist. A set that cannot be
	/// set up is disabled, so callers never fail because of counters.
	/// </summary>
	public class PerformanceCounters
	{
		private static readonly Log log = new Log();

		private readonly string categoryName;
		private readonly CounterCreationDataCollection counterData;
		private readonly string instanceName;
		private readonly PerformanceCounterCategoryType categoryType;
		private readonly Dictionary<string, PerformanceCounter> counters = new Dictionary<string, PerformanceCounter>();

		public PerformanceCounters(string category, CounterCreationDataCollection counterData, string instanceName)
			: this(category, counterData, instanceName, PerformanceCounterCategoryType.MultiInstance)
		{
		}

		protected PerformanceCounters(string category, CounterCreationDataCollection counterData, string instanceName, PerformanceCounterCategoryType categoryType)
		{
			categoryName = category;
			this.counterData = counterData;
			this.instanceName = instanceName;
			this.categoryType = categoryType;
		}

		/// <summary>
		/// While set, nothing is created or written.
		/// </summary>
		public bool Disabled { get; set; }

		/// <summary>
		/// Reads the application setting "&lt;name&gt;.PerformanceCountersDisabled" (true/false);
		/// <paramref name="defaultValue"/> when it is missing or not a boolean.
		/// </summary>
		public static bool IsDisabled(string name, bool defaultValue)
		{
			bool disabled;
			string value = ConfigurationManager.AppSettings[name + ".PerformanceCountersDisabled"];
			return bool.TryParse(value, out disabled) ? disabled : defaultValue;
		}

		/// <summary>
		/// Creates the category when missing and opens the counters. Another process may be creating the
		/// category at the same time, so failures are retried until <paramref name="timeout"/> has passed;
		/// then the set is disabled.
		/// </summary>
		public void Initialize(TimeSpan timeout)
		{
			if (Disabled)
				return;
			DateTime deadline = DateTime.UtcNow + timeout;
			while (true)
			{
				try
				{
					if (!PerformanceCounterCategory.Exists(categoryName))
						PerformanceCounterCategory.Create(categoryName, string.Empty, categoryType, counterData);
					foreach (CounterCreationData data in counterData)
						counters[data.CounterName] = new PerformanceCounter(categoryName, data.CounterName, instanceName, false);
					return;
				}
				catch (Exception ex)
				{
					if (DateTime.UtcNow >= deadline)
					{
						log.Warn(string.Format("Performance counters of category '{0}' are disabled.", categoryName), ex);
						Disabled = true;
						return;
					}
					Thread.Sleep(100);
				}
			}
		}

		public void Increment(string counterName)
		{
			IncrementBy(counterName, 1);
		}

		public void IncrementBy(string counterName, long value)
		{
			PerformanceCounter counter;
			if (Disabled || !counters.TryGetValue(counterName, out counter))
				return;
			try
			{
				counter.IncrementBy(value);
			}
			catch (Exception ex)
			{
				log.Debug(string.Format("Cannot write performance counter '{0}'.", counterName), ex);
			}
		}
	}
}
