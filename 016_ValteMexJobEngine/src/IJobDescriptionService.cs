using ValteMex.Collector.Contract;

namespace ValteMex.JobEngine
{
	/// <summary>
	/// Serves the description of the job being run.
	/// </summary>
	public interface IJobDescriptionService
	{
		JobDescription JobDescription { get; }
	}
}
