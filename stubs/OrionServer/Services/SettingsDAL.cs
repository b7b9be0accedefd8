// Stand-in for the Orion server's settings store: table Settings of the Orion database.
using System;
using System.Data.SqlClient;
using ValteMex.Orion.Common;

namespace ValteMex.Orion.Core.Common
{
	public static class SettingsDAL
	{
		/// <summary>
		/// The setting's current value as text, or null when there is no such setting.
		/// </summary>
		public static string Get(string settingId)
		{
			using (SqlCommand command = SqlHelper.GetTextCommand("SELECT CurrentValue FROM Settings WHERE SettingID = @id"))
			{
				command.Parameters.AddWithValue("@id", settingId);
				object value = SqlHelper.ExecuteScalar(command);
				return value == null || value == DBNull.Value ? null : Convert.ToString(value);
			}
		}
	}
}
