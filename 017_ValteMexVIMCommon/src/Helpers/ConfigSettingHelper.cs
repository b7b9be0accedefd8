using System.Configuration;

namespace ValteMex.VIM.Common.Helpers
{
	/// <summary>
	/// Reads the application's settings (appSettings of its configuration file).
	/// </summary>
	public static class ConfigSettingHelper
	{
		public static int GetInt(string key, int defaultValue)
		{
			int value;
			return int.TryParse(ConfigurationManager.AppSettings[key], out value) ? value : defaultValue;
		}

		public static string GetString(string key, string defaultValue)
		{
			return ConfigurationManager.AppSettings[key] ?? defaultValue;
		}
	}
}
