using System.Runtime.Serialization;

namespace ValteMex.NPM.Common.Models.Discovery
{
	/// <summary>
	/// One row of a device's interface table as the discovery found it.
	/// </summary>
	[DataContract(Namespace = "http://schemas.valtemex.com/2011/NPM/Common/Models/Discovery")]
	public class DiscoveredInterface
	{
		[DataMember]
		public int InterfaceIndex { get; set; }

		/// <summary>
		/// The interface description (ifDescr).
		/// </summary>
		[DataMember]
		public string InterfaceName { get; set; }

		[DataMember]
		public string IfName { get; set; }

		[DataMember]
		public string InterfaceAlias { get; set; }

		[DataMember]
		public int InterfaceType { get; set; }

		[DataMember]
		public string PhysicalAddress { get; set; }

		/// <summary>
		/// Bits per second.
		/// </summary>
		[DataMember]
		public decimal InterfaceSpeed { get; set; }

		[DataMember]
		public int AdminStatus { get; set; }

		[DataMember]
		public int OperStatus { get; set; }
	}
}
