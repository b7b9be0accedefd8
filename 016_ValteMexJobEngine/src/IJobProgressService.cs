namespace ValteMex.JobEngine
{
	/// <summary>
	/// Takes the progress messages of the job being run.
	/// </summary>
	public interface IJobProgressService
	{
		void UpdateProgress(string progress);
	}
}
