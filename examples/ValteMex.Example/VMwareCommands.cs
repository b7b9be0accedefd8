/*
 * Two console handlers for VMware. Connect asks the SDK URL which API versions it supports and
 * picks the connection class by the first one. It then logs in, prints the about information from
 * the service content, and disconnects in a finally block once logged in. Credentials matches a
 * verb and an exact argument count against add, list and remove on a VimCredentialManager, and
 * anything else prints the usage.
 */
using System;
using System.Linq;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util.VMwareService;

namespace ValteMex.Example
{
	/// <summary>
	/// VMware subcommands: what the VIM job does to reach a vCenter or ESX host, and the VIM credential store.
	/// </summary>
	internal static class VMwareCommands
	{
		/// <summary>
		/// vmware-connect &lt;sdk url&gt; &lt;user&gt; &lt;password&gt;: detects the API, logs in, prints the about information, logs out.
		/// </summary>
		public static int Connect(string[] args)
		{
			if (args.Length != 3)
			{
				Console.Error.WriteLine("usage: vmware-connect <sdk url> <user> <password>");
				return 2;
			}
			// An empty list ends the command with exit code 1 before any login. Only the first
			// entry is used below.
			var versions = VmwareVersionUtil.GetSupportedVersions(args[0]);
			if (versions.Count == 0)
			{
				Console.Error.WriteLine("error: no VMware API found at " + args[0]);
				return 1;
			}
			// Vim25 gets the Vim25 connection class, and any other first version falls back to the
			// Vim2 class.
			IVmwareConnection connection = versions[0] == VmwareServiceVersion.Vim25
				? (IVmwareConnection)new VMwareVim25Connection("ServiceInstance")
				: new VMwareVim2Connection("ServiceInstance");
			Console.WriteLine("API:      {0} ({1})", versions[0], connection.GetType().Name);
			// Connect runs outside the try. If the login throws, Disconnect is never called and
			// Main reports the error with exit code 1.
			connection.Connect(60000, args[0], args[1], args[2]);
			try
			{
				AboutInfo about = connection.ParseServiceContent();
				Console.WriteLine("Product:  {0}", about.ProductName);
				Console.WriteLine("Version:  {0}", about.ProductVersion);
				Console.WriteLine("Full:     {0}", about.FullName);
				Console.WriteLine("Type:     {0}", about.InfrastuctureType);
				// "logged in" means only that the connection holds at least one cookie.
				Console.WriteLine("Session:  {0}", connection.GetCookieCollection().Count > 0 ? "logged in" : "none");
			}
			finally
			{
				// Logout still runs when printing the about information throws; the exception then
				// goes on to Main.
				connection.Disconnect();
			}
			Console.WriteLine("Logged out.");
			return 0;
		}

		/// <summary>
		/// vim-credentials add &lt;description&gt; &lt;user&gt; &lt;password&gt; | list | remove &lt;id&gt;
		/// </summary>
		public static int Credentials(string[] args)
		{
			var manager = new VimCredentialManager();
			// With no arguments, verb is null, matches no branch and falls through to the usage
			// with exit code 2.
			string verb = args.FirstOrDefault();
			if (verb == "add" && args.Length == 4)
			{
				var credential = new Credential { Description = args[1], Username = args[2], Password = args[3] };
				manager.AddCredential(credential);
				Console.WriteLine("Added credential {0}.", credential.ID);
				return 0;
			}
			if (verb == "list" && args.Length == 1)
			{
				foreach (var credential in manager.GetCredentials())
					Console.WriteLine("{0}\t{1}\t{2}\t{3}", credential.ID, credential.Description, credential.Username, new string('*', (credential.Password ?? "").Length));
				return 0;
			}
			if (verb == "remove" && args.Length == 2)
			{
				// A non-numeric id makes long.Parse throw, which Main turns into exit code 1. The
				// message below is printed whenever DeleteCredential returns without throwing.
				manager.DeleteCredential(long.Parse(args[1]));
				Console.WriteLine("Removed credential {0}.", args[1]);
				return 0;
			}
			// Reached by an unknown verb or a wrong argument count, for example "add" with only a
			// user and a password.
			Console.Error.WriteLine("usage: vim-credentials add <description> <user> <password> | list | remove <id>");
			return 2;
		}
	}
}
