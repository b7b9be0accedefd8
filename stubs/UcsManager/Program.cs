// Stand-in for a UCS Manager (the XML API over HTTP); see UcsManagerServer.cs.
using System;
using System.Threading;

namespace ValteMex.Stubs.UcsManager
{
	public static class Program
	{
		/// <summary>
		/// UcsManager.exe &lt;port&gt; &lt;inventory.xml&gt;: serves the inventory on http://127.0.0.1:&lt;port&gt;/nuova
		/// until the process is stopped.
		/// </summary>
		public static int Main(string[] args)
		{
			int port;
			if (args.Length != 2 || !int.TryParse(args[0], out port))
			{
				Console.Error.WriteLine("usage: UcsManager.exe <port> <inventory.xml>");
				return 2;
			}

			var server = new UcsManagerServer(args[1]);
			server.Start(port);
			Console.WriteLine("UCS Manager stand-in listening on http://127.0.0.1:{0}/nuova", port);
			Thread.Sleep(Timeout.Infinite);
			return 0;
		}
	}
}
