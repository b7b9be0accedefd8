using System;
using System.Collections.Concurrent;
using ValteMex.Logging;

namespace ValteMex.Serialization.Json.Observers.PropertyBag
{
	/// <summary>
	/// Collects the value types that pass through property bags, so that a white list of them can be made.
	/// </summary>
	public static class PropertyBagWhiteListCollector
	{
		private static readonly Log log = new Log();
		private static readonly ConcurrentDictionary<Type, bool> Seen = new ConcurrentDictionary<Type, bool>();

		/// <summary>
		/// Records the type of <paramref name="value"/> the first time it is seen, with the method and assembly that used it.
		/// </summary>
		public static void LogObjectInfo(object value, string method, string assemblyName)
		{
			if (value == null || !Seen.TryAdd(value.GetType(), true))
				return;
			log.DebugFormat("PropertyBag value type {0} used by {1} in {2}", value.GetType().AssemblyQualifiedName, method, assemblyName);
		}
	}
}
