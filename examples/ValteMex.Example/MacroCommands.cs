using System;
using ValteMex.Orion.Common;
using ValteMex.Orion.MacroProcessor;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the alert-macro processor (004), on the Orion database of VALTEMEX_ORION_DB.
	/// </summary>
	internal static class MacroCommands
	{
		/// <summary>macro "&lt;text&gt;" [&lt;type&gt; &lt;id&gt;]: the text with its macros replaced for that object.</summary>
		public static int Macro(string[] args)
		{
			if (args.Length != 1 && args.Length != 3)
			{
				Console.Error.WriteLine("usage: macro \"<text>\" [<type> <id>]   (type as in Schemas/*.NetObjects, e.g. Node, Interface)");
				return 2;
			}
			var parser = args.Length == 3 ? new MacroParser(args[2], args[1]) : new MacroParser();
			// the alerting host's part: the database, the data dictionary and the object's context
			parser.MyDBConnection = DatabaseFunctions.CreateConnection(false);
			parser.RefreshDataDictionary();
			if (args.Length == 3)
			{
				parser.NetObjectID = args[2];
				int.TryParse(parser.ParseMacros("${Node.NodeID}"), out var nodeId);
				parser.NodeID = nodeId;
				parser.NodeName = parser.ParseMacros("${Node.Caption}");
				parser.ObjectName = parser.ParseMacros("${" + MacroParser.LookupNameField(args[1]) + "}");
			}
			Console.WriteLine(parser.ParseMacros(args[0]));
			if (!string.IsNullOrEmpty(parser.LastError))
				Console.WriteLine("LastError: " + parser.LastError.Trim());
			return 0;
		}
	}
}
