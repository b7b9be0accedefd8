using System;
using System.Management;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// Builds WQL select queries.
	/// </summary>
	public static class WmiQueryBuilder
	{
		/// <summary>
		/// The kind of comparison a condition holds. The condition is WQL text and is used as it is.
		/// </summary>
		public enum WQLConditionType
		{
			Equal
		}

		public static ObjectQuery GetSelectQuery(string className, string[] properties)
		{
			return new SelectQuery(className, null, properties);
		}

		/// <summary>
		/// Adds the condition to the query's WHERE clause, joined with AND to the conditions already there.
		/// </summary>
		public static void AddCondition(ObjectQuery query, string condition, WQLConditionType conditionType)
		{
			var select = (SelectQuery)query;
			select.Condition = String.IsNullOrEmpty(select.Condition)
				? condition
				: String.Format("({0}) AND ({1})", select.Condition, condition);
		}
	}
}
