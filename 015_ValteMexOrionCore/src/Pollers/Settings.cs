using System;
using System.Net;
using System.Runtime.Serialization;

namespace ValteMex.Orion.Pollers.Framework
{
	/// <summary>
	/// Settings that apply to every poll of one kind (SNMP, WMI).
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class GlobalSettingsBase
	{
		public GlobalSettingsBase()
		{
			RetryCount = 2;
		}

		/// <summary>
		/// How many times a poll that fails with a protocol error is repeated.
		/// </summary>
		[DataMember]
		public int RetryCount { get; set; }
	}

	/// <summary>
	/// The settings of the polled node.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class SettingsBase
	{
		[DataMember]
		public IPAddress TargetIP { get; set; }
	}

	/// <summary>
	/// The settings of one poller on a node.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class PollerSettingsBase
	{
	}

	/// <summary>
	/// The settings of one inventory on a node.
	/// </summary>
	[Serializable]
	[DataContract(Namespace = "http://schemas.valtemex.com/2008/Orion")]
	public class InventorySettingsBase
	{
	}

	public static class SettingsHelper
	{
		/// <summary>
		/// Throws when the inventory got no settings, or settings of another kind than <typeparamref name="T"/>.
		/// </summary>
		public static void ValidateInventorySettings<T>(InventorySettingsBase inventorySettings) where T : InventorySettingsBase
		{
			if (inventorySettings == null)
				throw new ArgumentNullException("inventorySettings");
			if (!(inventorySettings is T))
				throw new ArgumentException(string.Format("Inventory settings of type {0} expected, not {1}.", typeof(T).Name, inventorySettings.GetType().Name), "inventorySettings");
		}
	}
}
