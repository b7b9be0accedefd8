using System;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.SharedCredentials;

namespace ValteMex.Orion.Core.Models.Credentials
{
	/// <summary>
	/// The base of the SNMP credentials; <see cref="Order"/> is the order in which they are tried.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2011/Orion/Core/Models/Credentials")]
	public abstract class SnmpCredentials : Credential
	{
		[DataMember]
		public int Order { get; set; }
	}
}
