using System;
using System.Data;
using System.Management;
using System.Runtime.InteropServices;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// Opens WMI connections and runs queries; the rows come back as a data reader, one column per
	/// property (a missing value reads as DBNull). WMI failures are thrown as <see cref="WmiExceptionBase"/>.
	/// </summary>
	public class WmiManager
	{
		public WmiConnection OpenConnection(WmiRequest request)
		{
			var scope = new ManagementScope(string.Format(@"\\{0}\{1}", request.TargetComputer, request.RootNamespace));
			try
			{
				scope.Connect();
			}
			catch (Exception ex)
			{
				throw Wrap(ex, request);
			}
			return new WmiConnection(scope);
		}

		/// <summary>
		/// Runs the request on a connection of its own.
		/// </summary>
		public IDataReader Query(WmiRequest request)
		{
			using (WmiConnection connection = OpenConnection(request))
			{
				return Query(request, connection);
			}
		}

		public IDataReader Query(WmiRequest request, WmiConnection connection)
		{
			var table = new DataTable();
			try
			{
				using (var searcher = new ManagementObjectSearcher(connection.Scope, request.ObjectQuery, request.EnumerationOptions))
				using (ManagementObjectCollection results = searcher.Get())
				{
					foreach (ManagementBaseObject item in results)
					{
						using (item)
						{
							DataRow row = table.NewRow();
							foreach (PropertyData property in item.Properties)
							{
								if (!table.Columns.Contains(property.Name))
									table.Columns.Add(property.Name, typeof(object));
								row[property.Name] = property.Value ?? DBNull.Value;
							}
							table.Rows.Add(row);
						}
					}
				}
			}
			catch (Exception ex)
			{
				throw Wrap(ex, request);
			}
			return table.CreateDataReader();
		}

		private static Exception Wrap(Exception ex, WmiRequest request)
		{
			if (!(ex is ManagementException || ex is COMException || ex is UnauthorizedAccessException))
				return ex;
			string query = request.ObjectQuery == null ? string.Empty : string.Format(" '{0}'", request.ObjectQuery);
			return new WmiExceptionBase(string.Format("WMI request{0} to {1}\\{2} failed: {3}",
				query, request.TargetComputer, request.RootNamespace, ex.Message.Trim()), ex);
		}
	}
}
