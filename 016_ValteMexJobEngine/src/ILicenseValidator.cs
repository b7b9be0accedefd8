namespace ValteMex.JobEngine
{
	/// <summary>
	/// The licence check of a job assembly; it throws when the licence does not allow the job.
	/// </summary>
	public interface ILicenseValidator
	{
		void VerifyLicense();
	}
}
