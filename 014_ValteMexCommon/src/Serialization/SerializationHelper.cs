using System.Diagnostics;
using System.Reflection;

namespace ValteMex.Serialization.Json
{
	/// <summary>
	/// Tells who asked for a serialization, for the white-list observers.
	/// </summary>
	public static class SerializationHelper
	{
		/// <summary>
		/// The first method on the stack outside the serialization code, as "Type.Method".
		/// </summary>
		public static string GetMethodFromStackTrace()
		{
			var own = typeof(SerializationHelper).Assembly;
			foreach (var frame in new StackTrace(1, false).GetFrames() ?? new StackFrame[0])
			{
				MethodBase method = frame.GetMethod();
				var type = method?.DeclaringType;
				if (type == null || type.Assembly == own || type.Namespace == "ValteMex.Collector.Contract")
					continue;
				return type.FullName + "." + method.Name;
			}
			return string.Empty;
		}

		/// <summary>
		/// The name of the program's entry assembly (or of the calling one where there is none).
		/// </summary>
		public static string GetAssemblyName()
		{
			return (Assembly.GetEntryAssembly() ?? Assembly.GetCallingAssembly()).GetName().Name;
		}
	}
}
