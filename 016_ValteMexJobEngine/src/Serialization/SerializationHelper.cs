using System.IO;
using System.Xml.Serialization;

namespace ValteMex.JobEngine.Serialization
{
	/// <summary>
	/// XML text form of a job's settings and credentials, through <see cref="XmlSerializer"/>.
	/// </summary>
	public static class SerializationHelper<T>
	{
		public static string ToXmlString(T value)
		{
			var serializer = new XmlSerializer(typeof(T));
			using (var writer = new StringWriter())
			{
				serializer.Serialize(writer, value);
				return writer.ToString();
			}
		}

		public static T FromXml(string xml)
		{
			var serializer = new XmlSerializer(typeof(T));
			using (var reader = new StringReader(xml))
				return (T)serializer.Deserialize(reader);
		}
	}
}
