using System;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// A WMI call failed (the computer, namespace or class is not reachable, access denied, invalid query).
	/// Pollers repeat a poll that fails with it.
	/// </summary>
	[Serializable]
	public class WmiExceptionBase : Exception
	{
		public WmiExceptionBase(string message, Exception innerException)
			: base(message, innerException)
		{
		}
	}
}
