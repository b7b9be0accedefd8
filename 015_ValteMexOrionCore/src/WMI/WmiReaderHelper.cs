using System;
using System.Data;
using System.Globalization;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// Reads typed values from the rows of a WMI query.
	/// </summary>
	public static class WmiReaderHelper
	{
		/// <summary>
		/// The property converted to <typeparamref name="T"/>; a missing value gives null for a string and
		/// throws for a value type.
		/// </summary>
		public static T ReadValue<T>(IDataReader reader, string propertyName) where T : IConvertible
		{
			object value = reader[propertyName];
			return (T)Convert.ChangeType(value is DBNull ? null : value, typeof(T), CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// The property converted to <typeparamref name="T"/>, or default(T) when it has no value.
		/// </summary>
		public static T ReadNullableValue<T>(IDataReader reader, string propertyName)
		{
			object value = reader[propertyName];
			if (value == null || value is DBNull)
				return default(T);
			return (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
		}
	}
}
