using ValteMex.Collector.Contract;

namespace ValteMex.JobEngine
{
	/// <summary>
	/// The job engine's side of a running job: hands out its services (<see cref="IJobDescriptionService"/>,
	/// <see cref="Streaming.IJobResultStorage"/>, <see cref="IJobProgressService"/>) through
	/// <see cref="IHostServiceProvider.GetHostService{T}"/>.
	/// </summary>
	public interface IJobExecutionHost : IHostServiceProvider
	{
		void RequestTermination();
	}
}
