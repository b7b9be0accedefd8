/*
 * Runs one subcommand: the first argument picks a handler, the handler gets the remaining
 * arguments, and its return value becomes the exit code. Exit code 2 means usage: no arguments or
 * an unknown subcommand. Exit code 1 means a handler threw.
 */
using System;
using System.Linq;

namespace ValteMex.Example
{
	/// <summary>
	/// The example program: each subcommand does a host's part for one library or plug-in and prints the result.
	/// </summary>
	public static class Program
	{
		public static int Main(string[] args)
		{
			if (args.Length == 0)
				return Usage();
			// The handler never sees the subcommand name: for "macro a b" it gets ["a", "b"].
			var rest = args.Skip(1).ToArray();
			try
			{
				switch (args[0])
				{
					case "subnets": return CollectorAndTopologyCommands.Subnets(rest);
					case "propertybag": return CollectorAndTopologyCommands.PropertyBagXml(rest);
					case "hyperv-poll": return HyperVCommands.Poll(rest);
					case "hyperv-inventory": return HyperVCommands.Inventory(rest);
					case "vmware-connect": return VMwareCommands.Connect(rest);
					case "vim-credentials": return VMwareCommands.Credentials(rest);
					case "topology": return TopologyCommands.Topology(rest);
					case "macro": return MacroCommands.Macro(rest);
					case "ucs-poll": return NpmCommands.UcsPoll(rest);
					case "npm-discovery": return NpmCommands.NpmDiscovery(rest);
					case "vim-discovery": return DiscoveryCommands.VimDiscovery(rest);
					case "hyperv-discovery": return DiscoveryCommands.HyperVDiscovery(rest);
					default: return Usage();
				}
			}
			catch (Exception ex)
			{
				// Only the message is printed, without the stack trace. Any exception from any
				// handler ends up here.
				Console.Error.WriteLine("error: " + ex.Message);
				return 1;
			}
		}

		private static int Usage()
		{
			Console.Error.WriteLine("usage: ValteMex.Example.exe <subcommand> [arguments]; see README.md");
			return 2;
		}
	}
}
