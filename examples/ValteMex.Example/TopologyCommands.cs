using System;
using System.IO;
using System.Runtime.Serialization;
using System.Xml;
using ValteMex.MSP.Topology.Adapter;
using ValteMex.MSP.Topology.Models.Models;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the MSP topology scanner (008, 009): the example does the MSP agent's part.
	/// </summary>
	internal static class TopologyCommands
	{
		/// <summary>
		/// topology &lt;job file&gt;: reads a TopologyJob (DataContract XML), runs the scan and prints the
		/// TopologyResult as XML; the scan's progress goes to standard error.
		/// </summary>
		public static int Topology(string[] args)
		{
			if (args.Length != 1)
			{
				Console.Error.WriteLine("usage: topology <job file>");
				return 2;
			}

			TopologyJob job;
			using (var reader = XmlReader.Create(args[0]))
				job = (TopologyJob)new DataContractSerializer(typeof(TopologyJob)).ReadObject(reader);

			var result = new TopologyScanner { JeLog = Console.Error.WriteLine }.Execute(job);
			if (result == null)
				return 1;

			using (var writer = XmlWriter.Create(Console.Out, new XmlWriterSettings { Indent = true }))
				new DataContractSerializer(typeof(TopologyResult)).WriteObject(writer, result);
			Console.WriteLine();
			return 0;
		}
	}
}
