/*
 * Names this plugin to the pollers framework by overriding PluginName with a fixed string.
 */
using ValteMex.Orion.Pollers.Framework;

namespace ValteMex.VIM.Pollers
{
	public class VIMPollersPluginInfo : PollersPluginInfo
	{
		public override string PluginName
		{
			get
			{
				return "ValteMex.VIM.Pollers";
			}
		}
	}
}
