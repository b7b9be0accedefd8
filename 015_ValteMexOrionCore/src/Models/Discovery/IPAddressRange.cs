using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.Models.Discovery
{
	/// <summary>
	/// A range of addresses to discover, from <see cref="RangeBegin"/> to <see cref="RangeEnd"/> inclusive.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class IPAddressRange
	{
		[DataMember]
		public string RangeBegin { get; set; }

		[DataMember]
		public string RangeEnd { get; set; }

		public override string ToString() => $"{RangeBegin}-{RangeEnd}";
	}
}
