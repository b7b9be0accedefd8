using ValteMex.JobEngine.Streaming;

namespace ValteMex.JobEngine
{
	/// <summary>
	/// A job the job engine runs: it is created from the description's type name through its public
	/// parameterless constructor and started with the host that serves its description and storage.
	/// </summary>
	public interface IJob2
	{
		void Execute(IJobExecutionHost host);

		void Execute(IJobResultStorage output);

		void Cancel();
	}
}
