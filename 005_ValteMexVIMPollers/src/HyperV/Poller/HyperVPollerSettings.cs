using System;
using System.Runtime.Serialization;
using ValteMex.Orion.Pollers.Framework;

namespace ValteMex.VIM.Pollers.HyperV.Poller
{
	/// <summary>
	/// The settings of the Hyper-V poller on one node: the node's id, which the poll writes into its log lines.
	/// </summary>
	[Serializable]
	[DataContract(Name = "HyperVPollerSettings", Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class HyperVPollerSettings : PollerSettingsBase
	{
		[DataMember]
		public int NodeId { get; set; }
	}
}
