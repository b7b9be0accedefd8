using System;
using System.Management;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// An open connection to one namespace of one computer.
	/// </summary>
	public class WmiConnection : IDisposable
	{
		public WmiConnection(ManagementScope scope)
		{
			Scope = scope;
		}

		public ManagementScope Scope { get; private set; }

		public void Dispose()
		{
			Scope = null;
		}
	}
}
