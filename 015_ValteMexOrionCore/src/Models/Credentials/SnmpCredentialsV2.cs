using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.Models.Credentials
{
	/// <summary>
	/// An SNMPv1/v2c credential: the community string.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2011/Orion/Core/Models/Credentials")]
	public class SnmpCredentialsV2 : SnmpCredentials
	{
		[DataMember]
		public string Community { get; set; }
	}
}
