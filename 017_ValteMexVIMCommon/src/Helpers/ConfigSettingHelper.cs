using System;
using System.Configuration;
using System.IO;

namespace ValteMex.VIM.Common.Helpers
{
	/// <summary>
	/// Reads the application's settings (appSettings of its configuration file).
	/// </summary>
	public static class ConfigSettingHelper
	{
		// Read from the configuration file itself: under Mono, once System.Web.Services is in use (the VMware
		// client), ConfigurationManager.AppSettings answers from the web configuration and loses the application's.
		private static readonly Lazy<KeyValueConfigurationCollection> FileSettings = new Lazy<KeyValueConfigurationCollection>(() =>
		{
			var file = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
			if (string.IsNullOrEmpty(file) || !File.Exists(file))
				return null;
			var map = new ExeConfigurationFileMap { ExeConfigFilename = file };
			return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None).AppSettings.Settings;
		});

		public static int GetInt(string key, int defaultValue)
		{
			int value;
			return int.TryParse(GetString(key, null), out value) ? value : defaultValue;
		}

		public static string GetString(string key, string defaultValue)
		{
			return FileSettings.Value?[key]?.Value ?? ConfigurationManager.AppSettings[key] ?? defaultValue;
		}
	}
}
