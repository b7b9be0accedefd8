/*
 * Serialized with the inherited Order and shared credential fields in the same 2011 data contract
 * namespace; each security part pairs an algorithm enum with a secret string and a flag.
 */
using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.Models.Credentials
{
	/// <summary>
	/// An SNMPv3 credential: the user, its context and the authentication and privacy keys.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2011/Orion/Core/Models/Credentials")]
	public class SnmpCredentialsV3 : SnmpCredentials
	{
		[DataMember]
		public string UserName { get; set; }

		[DataMember]
		public string Context { get; set; }

		/// <summary>
		/// Takes a SNMPv3PrivacyType value: No, DES or one of the AES sizes.
		/// </summary>
		[DataMember]
		public SNMPv3PrivacyType PrivacyType { get; set; }

		[DataMember]
		public string PrivacyPassword { get; set; }

		[DataMember]
		public bool PrivacyKeyIsPassword { get; set; }

		[DataMember]
		public SNMPv3AuthType AuthenticationType { get; set; }

		[DataMember]
		public string AuthenticationPassword { get; set; }

		[DataMember]
		public bool AuthenticationKeyIsPassword { get; set; }
	}
}
