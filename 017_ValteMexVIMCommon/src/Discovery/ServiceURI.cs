using System;

namespace ValteMex.VIM.Common.Models
{
	/// <summary>
	/// A template of a vSphere web service address; "{0}" stands for the server's address.
	/// </summary>
	[Serializable]
	public class ServiceURI
	{
		public long Id { get; set; }

		public string URI { get; set; }
	}
}
