using System.Diagnostics;

namespace ValteMex.Common.Diagnostics
{
	/// <summary>
	/// Counters that every process adds to: a single-instance category, so the values are the sum over
	/// all processes that write them.
	/// </summary>
	public class PerformanceCountersMultiProcess : PerformanceCounters
	{
		public PerformanceCountersMultiProcess(string category, CounterCreationDataCollection counterData)
			: base(category, counterData, string.Empty, PerformanceCounterCategoryType.SingleInstance)
		{
		}
	}
}
