using System.IO;

namespace ValteMex.JobEngine.Streaming
{
	/// <summary>
	/// Keeps a job's results: each named stream is stored when the job closes it.
	/// </summary>
	public interface IJobResultStorage
	{
		Stream CreateStream(string streamName);
	}
}
