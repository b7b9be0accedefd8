using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.Models.Discovery
{
	/// <summary>
	/// An IPv4 subnet to discover, given by an address in it and its dotted mask.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion/Discovery")]
	public class Subnet
	{
		public Subnet(string ip, string mask)
		{
			SubnetIP = ip;
			SubnetMask = mask;
		}

		[DataMember]
		public string SubnetIP { get; set; }

		[DataMember]
		public string SubnetMask { get; set; }

		public override string ToString() => $"{SubnetIP}/{SubnetMask}";
	}
}
