using System;

namespace ValteMex.Orion.Core.Common.Models
{
	/// <summary>
	/// An Orion node as the Nodes table keeps it (the columns the plug-ins read and write).
	/// </summary>
	[Serializable]
	public class Node
	{
		public int ID { get; set; }

		/// <summary>
		/// How the node is polled: "SNMP", "WMI", "ICMP", …
		/// </summary>
		public string ObjectSubType { get; set; }

		public string MachineType { get; set; }

		public string EntityType { get; set; }

		public string Vendor { get; set; }

		public string VendorIcon { get; set; }
	}
}
