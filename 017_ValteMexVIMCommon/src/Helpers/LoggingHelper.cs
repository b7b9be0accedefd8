/*
 * Builds a text dump of an object for logs by reflecting over its public instance properties.
 */
using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using System.Text;

namespace ValteMex.VIM.Common.Helpers
{
	public static class LoggingHelper
	{
		/// <summary>
		/// One line "Name: value" per public readable property (collections as their items).
		/// </summary>
		public static string DumpObjectProperties(object value)
		{
			if (value == null)
				return "null";
			if (value is string)
				return (string)value;
			var sb = new StringBuilder(value.GetType().Name);
			foreach (PropertyInfo property in value.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				// Indexed properties are skipped, since GetValue with no index arguments cannot
				// read them.
				if (!property.CanRead || property.GetIndexParameters().Length > 0)
					continue;
				object item = property.GetValue(value, null);
				// Collections are listed as their items, so a List<int> holding 1 and 2 gives "[1,
				// 2]"; a null property gives "".
				string text = item is IEnumerable && !(item is string)
					? "[" + String.Join(", ", ((IEnumerable)item).Cast<object>()) + "]"
					: Convert.ToString(item);
				sb.AppendLine().AppendFormat("{0}: {1}", property.Name, text);
			}
			return sb.ToString();
		}
	}
}
