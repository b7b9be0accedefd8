namespace ValteMex.Orion.Core.Models.Enums
{
	/// <summary>
	/// What kind of machine a discovered node is; None when discovery could not tell.
	/// </summary>
	public enum DiscoveredNodeSubType
	{
		None,
		Agent,
		Server,
		VirtualInterface,
		Workstation
	}
}
