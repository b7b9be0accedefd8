using System.IO;
using System.Runtime.Serialization;
using System.Xml;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Discovery.Contract.DiscoveryPlugin;

namespace ValteMex.Orion.Core.Common.Models
{
	/// <summary>
	/// The stored text form of a plug-in configuration: DataContract XML, with the plug-in's known types.
	/// </summary>
	public static class DiscoveryPluginConfigurationSerializer
	{
		public static string Serialize(IDiscoveryPlugin plugin, DiscoveryPluginConfigurationBase configuration)
		{
			var serializer = new DataContractSerializer(typeof(DiscoveryPluginConfigurationBase), plugin.GetKnownTypes());
			using (var writer = new StringWriter())
			{
				using (var xml = XmlWriter.Create(writer))
					serializer.WriteObject(xml, configuration);
				return writer.ToString();
			}
		}
	}
}
