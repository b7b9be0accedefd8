/*
 * Converts objects to XmlSerializer text and back. FromXmlString<T> needs T to match the root
 * element that was written.
 */
using System.IO;
using System.Xml.Serialization;

namespace ValteMex.Orion.Core.Common
{
	/// <summary>
	/// XML text form of objects, through <see cref="XmlSerializer"/>.
	/// </summary>
	public static class Serializer
	{
		public static string ToXmlString<T>(T value)
		{
			// A null value falls back to the declared T, so a null string still gets a string
			// serializer.
			var serializer = new XmlSerializer(value == null ? typeof(T) : value.GetType());
			using (var writer = new StringWriter())
			{
				serializer.Serialize(writer, value);
				return writer.ToString();
			}
		}

		public static T FromXmlString<T>(string xml)
		{
			var serializer = new XmlSerializer(typeof(T));
			using (var reader = new StringReader(xml))
				return (T)serializer.Deserialize(reader);
		}
	}
}
