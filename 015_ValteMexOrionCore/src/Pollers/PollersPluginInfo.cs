namespace ValteMex.Orion.Pollers.Framework
{
	/// <summary>
	/// Identifies a pollers plug-in assembly to the pollers framework host.
	/// </summary>
	public abstract class PollersPluginInfo
	{
		public abstract string PluginName { get; }
	}
}
