/*
 * Converts objects to DataContractSerializer XML text and back. ToXmlString uses the runtime type,
 * so FromXmlString<T> succeeds only when T's contract matches that root element.
 */
using System.IO;
using System.Runtime.Serialization;
using System.Xml;

namespace ValteMex.Orion.Common
{
	/// <summary>
	/// Data-contract XML of an object, and back.
	/// </summary>
	public static class ContractSerializer
	{
		public static string ToXmlString(object value)
		{
			var serializer = new DataContractSerializer(value.GetType());
			using (var writer = new StringWriter())
			{
				// Disposing the XmlWriter first flushes its buffered output into the StringWriter
				// before it is read.
				using (var xml = XmlWriter.Create(writer))
				{
					serializer.WriteObject(xml, value);
				}
				return writer.ToString();
			}
		}

		public static T FromXmlString<T>(string xml)
		{
			var serializer = new DataContractSerializer(typeof(T));
			using (var reader = XmlReader.Create(new StringReader(xml)))
			{
				return (T)serializer.ReadObject(reader);
			}
		}
	}
}
