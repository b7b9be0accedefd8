using ValteMex.Orion.Core.SharedCredentials;

namespace ValteMex.Orion.Pollers.Framework
{
	/// <summary>
	/// A poller that can also list what a node holds (its inventory).
	/// </summary>
	public interface IInventory
	{
		InventoryResultBase DoInventory(GlobalSettingsBase globalSettings, SettingsBase nodeSettings, InventorySettingsBase inventorySettings, Credential credentials);
	}
}
