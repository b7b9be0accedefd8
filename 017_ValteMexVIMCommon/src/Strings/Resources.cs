namespace ValteMex.VIM.Strings
{
	/// <summary>
	/// The VIM library's messages.
	/// </summary>
	public static class Resources
	{
		/// <summary>The Hyper-V poll found no row of the host itself.</summary>
		public static string VIMLIBCODE_PF0_1
		{
			get { return "The Hyper-V host was not found among the computer systems of the virtualization namespace."; }
		}

		/// <summary>The Hyper-V poll found no virtual system management service.</summary>
		public static string VIMLIBCODE_PF0_2
		{
			get { return "The Hyper-V virtual system management service (Msvm_VirtualSystemManagementService) was not found on the host."; }
		}
	}
}
