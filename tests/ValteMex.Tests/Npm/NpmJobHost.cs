using System;
using System.Collections.Generic;
using System.IO;
using ValteMex.Collector.Contract;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Streaming;
using ValteMex.Stubs.UcsManager;

namespace ValteMex.Tests.Npm
{
	/// <summary>
	/// The job engine's part for one job: serves the description and keeps the streams the job writes.
	/// </summary>
	internal sealed class NpmJobHost : IJobExecutionHost, IJobDescriptionService, IJobResultStorage
	{
		public readonly Dictionary<string, MemoryStream> Streams = new Dictionary<string, MemoryStream>();

		public NpmJobHost(JobDescription description)
		{
			JobDescription = description;
		}

		public JobDescription JobDescription { get; }

		public T GetHostService<T>() => this is T service ? service : default(T);

		public void RequestTermination()
		{
		}

		public Stream CreateStream(string streamName) => Streams[streamName] = new MemoryStream();

		/// <summary>
		/// The UCS Manager stand-in with its sample inventory on 127.0.0.1, on a free port.
		/// </summary>
		public static UcsManagerServer StartUcsManager(out int port)
		{
			port = VMware.VMwareTestSupport.FreePort();
			var server = new UcsManagerServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-inventory.xml"));
			server.Start(port);
			return server;
		}
	}
}
