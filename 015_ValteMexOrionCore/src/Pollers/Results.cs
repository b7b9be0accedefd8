using System;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Pollers.Framework
{
	public enum ResultState
	{
		Success,
		Failed
	}

	/// <summary>
	/// Why a poll or an inventory failed.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class ResultError
	{
		public ResultError()
		{
		}

		public ResultError(uint code, string message)
		{
			Code = code;
			ErrorMessage = message;
		}

		[DataMember]
		public uint Code { get; set; }

		[DataMember]
		public string ErrorMessage { get; set; }

		public override string ToString()
		{
			return string.Format("{0} ({1})", ErrorMessage, Code);
		}
	}

	/// <summary>
	/// The result of one poll: its outcome and, when it failed, the error.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public abstract class PollerResultBase
	{
		[DataMember]
		public ResultState Outcome { get; set; }

		[DataMember]
		public ResultError Error { get; set; }
	}

	/// <summary>
	/// The result of an inventory: besides the outcome, whether the target supports what was inventoried.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public abstract class InventoryResultBase : PollerResultBase
	{
		[DataMember]
		public bool IsSupported { get; set; }
	}

	/// <summary>
	/// The base of inventory results produced by a poller.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public abstract class InventoryPollerResult : InventoryResultBase
	{
	}
}
