using System;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the collector contract (001) and the topology helpers (007).
	/// </summary>
	internal static class CollectorAndTopologyCommands
	{
		public static int Subnets(string[] args)
		{
			throw new NotImplementedException();
		}

		public static int PropertyBagXml(string[] args)
		{
			throw new NotImplementedException();
		}
	}
}
