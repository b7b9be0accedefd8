using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Core.SharedCredentials
{
	/// <summary>
	/// The base of every credential kept in the shared credential store.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2011/Orion/Core/SharedCredentials")]
	public abstract class Credential
	{
		[DataMember]
		public int? ID { get; set; }

		[DataMember]
		public string Name { get; set; }

		[DataMember]
		public string Description { get; set; }

		[DataMember]
		public string Owner { get; set; }

		public override string ToString() => $"{GetType().Name} {ID} {Name}";
	}
}
