using System.Collections.Generic;

namespace ValteMex.VIM.Common.Extensions
{
	public static class DictionaryExtensions
	{
		/// <summary>
		/// The value stored under the key, or <paramref name="defaultValue"/> when there is none.
		/// </summary>
		public static object GetValueOrDefault(this IDictionary<string, object> dictionary, string key, object defaultValue)
		{
			object value;
			return dictionary.TryGetValue(key, out value) ? value : defaultValue;
		}
	}
}
