using System.IO;
using System.Runtime.Serialization;
using System.Xml;

namespace ValteMex.Orion.Common
{
	/// <summary>
	/// XML text form of data contracts, through <see cref="DataContractSerializer"/> (the known types
	/// come from the object's own contract).
	/// </summary>
	public static class SerializationHelper
	{
		public static string ToXmlString(object value)
		{
			var serializer = new DataContractSerializer(value.GetType());
			using (var writer = new StringWriter())
			{
				using (var xml = XmlWriter.Create(writer))
					serializer.WriteObject(xml, value);
				return writer.ToString();
			}
		}
	}
}
