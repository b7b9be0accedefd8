using System.Management;

namespace ValteMex.Net.WMI
{
	/// <summary>
	/// One WMI request: the target computer, the namespace (root\cimv2 unless set) and the query.
	/// </summary>
	public class WmiRequest
	{
		public const string DefaultNamespace = @"root\cimv2";

		public WmiRequest(string targetComputer)
		{
			TargetComputer = targetComputer;
			RootNamespace = DefaultNamespace;
			EnumerationOptions = new EnumerationOptions { ReturnImmediately = true, Rewindable = false };
		}

		public string TargetComputer { get; private set; }

		public string RootNamespace { get; set; }

		public ObjectQuery ObjectQuery { get; set; }

		public EnumerationOptions EnumerationOptions { get; private set; }
	}
}
