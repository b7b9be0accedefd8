// Stand-in for the Orion server's indication bus: each reported indication is written to table
// Indications of the Orion database, where subscribers (and the example) read it.
using System;
using System.Data.SqlClient;
using System.Linq;
using ValteMex.Orion.Common;
using ValteMex.Orion.Core.Common.Indications;

namespace ValteMex.Orion.Core.Common
{
	public class IndicationPublisher
	{
		public static IndicationPublisher CreateV3()
		{
			return new IndicationPublisher();
		}

		public void ReportIndication(IIndication indication)
		{
			string properties = string.Join(";", indication.IndicationProperties.Select(pair => pair.Key + "=" + pair.Value));
			using (SqlCommand command = SqlHelper.GetTextCommand("INSERT INTO Indications (IndicationType, IndicationTime, Properties) VALUES (@type, @time, @properties)"))
			{
				command.Parameters.AddWithValue("@type", indication.IndicationType.ToString());
				command.Parameters.AddWithValue("@time", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
				command.Parameters.AddWithValue("@properties", properties);
				SqlHelper.ExecuteNonQuery(command);
			}
		}
	}
}
