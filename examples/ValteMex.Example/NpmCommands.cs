/*
 * Runs two NPM jobs in process, UcsJob and DiscoveryJob, each with a JobHost that serves its
 * description and keeps in memory every stream it creates. Each command builds settings from the
 * arguments, turns them into a job description, verifies the license and executes the job with the
 * host. It then reads the NPM.Job.resultInfo stream back, UCS results through XmlSerializer and
 * discovered interfaces through DataContractSerializer. Exit codes are 0 on success, 1 when a
 * manager or the job fails, and 2 for bad arguments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Security;
using ValteMex.JobEngine.Serialization;
using ValteMex.JobEngine.Streaming;
using ValteMex.NPM.Common.Models.Discovery;
using ValteMex.NPM.Jobs;
using ValteMex.NPM.UCS;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Credentials;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the NPM jobs (010) and the UCS client (011): the job engine's part, that is the job
	/// description, a host serving it and a result storage, then the job's Execute and what it stored.
	/// </summary>
	internal static class NpmCommands
	{
		/// <summary>
		/// Both commands read their results from this stream name; Stored throws
		/// KeyNotFoundException when the job created no stream by this name.
		/// </summary>
		private const string ResultStream = "NPM.Job.resultInfo";

		/// <summary>
		/// ucs-poll &lt;host&gt; &lt;port&gt; &lt;login&gt; &lt;password&gt; [&lt;host&gt; &lt;port&gt; &lt;login&gt; &lt;password&gt; …]
		/// </summary>
		public static int UcsPoll(string[] args)
		{
			// Arguments come in groups of four, one group per UCS manager: 8 arguments make two
			// requests, and 6 are rejected.
			if (args.Length == 0 || args.Length % 4 != 0)
			{
				Console.Error.WriteLine("usage: ucs-poll <host> <port> <login> <password> [<host> <port> <login> <password> ...]");
				return 2;
			}

			var settings = new UcsJobDescription { Requests = new List<UcsRequest>() };
			for (int i = 0; i < args.Length; i += 4)
				settings.Requests.Add(new UcsRequest { IP = args[i], Port = int.Parse(args[i + 1]), Login = args[i + 2], Password = args[i + 3] });

			var host = new JobHost(UcsJob.CreateJobDescription(settings));
			// as the job engine does before it runs a job of 010
			new LicenseValidator().VerifyLicense();
			new UcsJob().Execute((IJobExecutionHost)host);

			UcsJobResults stored;
			// Stored copies the stream's bytes, so this new MemoryStream reads the job's XML from
			// the start, wherever the job left its position.
			using (var stream = new MemoryStream(host.Stored(ResultStream)))
				stored = (UcsJobResults)new XmlSerializer(typeof(UcsJobResults)).Deserialize(stream);

			// Results are paired with requests by index, which relies on the job storing one
			// result per request in request order.
			for (int i = 0; i < stored.Results.Count; i++)
			{
				var request = settings.Requests[i];
				var result = stored.Results[i];
				Console.WriteLine("UCS manager {0} as {1}: {2}", UcsSystem.CreateFullIP(request.IP, request.Port), request.Login, result.ResultType);
				if (result.ResultType != UcsResultType.Success)
				{
					// A multi-line error message is indented by prefixing each line after a line
					// break.
					Console.WriteLine("  " + result.ErrorMessage.Replace(Environment.NewLine, Environment.NewLine + "  "));
					continue;
				}
				// Manager is a single object, wrapped in a list so Print can be shared.
				Print("manager", new List<ManagedObject> { result.Manager });
				Print("chassis", result.Chassis);
				Print("blades", result.Blades);
				Print("fans", result.Fans);
				Print("psus", result.Psus);
				Print("switches", result.Switches);
				Print("interfaces", result.MgmtIfs);
				Print("events", result.Events);
				Console.WriteLine("  chassis-to-switch links ({0})", result.ChassisToSwitch.Count);
				foreach (var link in result.ChassisToSwitch)
					Console.WriteLine("    {0} -> {1}", UcsSystem.GetChassisDNByID(link.Attributes[UcsAttributes.FabricChassisEps.chassisId]),
						UcsSystem.GetSwitchDNByID(link.Attributes[UcsAttributes.FabricChassisEps.switchId]));
			}
			// Any failed manager gives exit code 1 even when others succeeded; an empty result
			// list gives 0, since All holds for no elements.
			return stored.Results.All(r => r.ResultType == UcsResultType.Success) ? 0 : 1;
		}

		/// <summary>
		/// Prints each object's name followed by every attribute except dn, type and name, as
		/// key=value pairs.
		/// </summary>
		private static void Print(string title, List<ManagedObject> objects)
		{
			Console.WriteLine("  {0} ({1})", title, objects.Count);
			foreach (var o in objects)
				Console.WriteLine("    {0}  {1}", o.Name, string.Join(" ", o.Attributes
					.Where(a => a.Key != "dn" && a.Key != "type" && a.Key != "name").Select(a => a.Key + "=" + a.Value)));
		}

		/// <summary>
		/// npm-discovery &lt;ip&gt; &lt;community&gt;, or
		/// npm-discovery &lt;ip&gt; -v3 &lt;user&gt; &lt;authType&gt; &lt;authPassword&gt; &lt;privacyType&gt; &lt;privacyPassword&gt;
		/// (authType None, MD5 or SHA1; privacyType No, DES, AES128, AES192 or AES256), through the
		/// SNMP agent stand-in plug-in (stubs/NpmSnmp) beside this program.
		/// </summary>
		public static int NpmDiscovery(string[] args)
		{
			// SNMP v3 needs exactly seven arguments with -v3 second. Any count other than 2 or 7
			// is rejected, and so are seven arguments without -v3.
			bool v3 = args.Length == 7 && args[1] == "-v3";
			if (args.Length != 2 && !v3)
			{
				Console.Error.WriteLine("usage: npm-discovery <ip> <community> | npm-discovery <ip> -v3 <user> <authType> <authPassword> <privacyType> <privacyPassword>");
				return 2;
			}

			// Fixed port 161 and timeout 2000 are used with full discovery; the SNMP work goes to
			// the type named here, loaded from NpmSnmp.dll in this program's base directory.
			var settings = new DiscoveryJobDescription
			{
				IPAddress = args[0],
				SNMPPort = 161,
				SNMPTimeout = 2000,
				SNMPVersion = v3 ? SNMPVersion.SNMP3 : SNMPVersion.SNMP2c,
				NPMPluginAssemblyName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NpmSnmp.dll"),
				NPMPluginTypeName = "ValteMex.Stubs.NpmSnmp.SnmpInterfaceDiscovery",
				DoFullDiscovery = true
			};
			// Auth and privacy types are parsed by name ignoring case, so md5 and aes128 are
			// accepted; an unknown name makes Enum.Parse throw ArgumentException.
			var credential = v3
				? new ValteMex.Orion.Core.Common.Models.SnmpCredentialsV2
				{
					SNMPv3UserName = args[2],
					SNMPv3AuthType = (SNMPv3AuthenticationType)Enum.Parse(typeof(SNMPv3AuthenticationType), args[3], true),
					SNMPv3AuthPassword = args[4],
					SNMPV3AuthKeyIsPwd = true,
					SNMPv3PrivacyType = (SNMPv3PrivacyType)Enum.Parse(typeof(SNMPv3PrivacyType), args[5], true),
					SNMPv3PrivacyPassword = args[6],
					SNMPV3PrivKeyIsPwd = true
				}
				: new ValteMex.Orion.Core.Common.Models.SnmpCredentialsV2 { CommunityString = args[1] };

			// CreateJobDescription leaves the credential to the caller.
			var description = DiscoveryJob.CreateJobDescription(settings);
			// The credential is attached as its XML serialization in CredentialBase.Data.
			description.Credential = new CredentialBase { Data = SerializationHelper<ValteMex.Orion.Core.Common.Models.SnmpCredentialsV2>.ToXmlString(credential) };

			var host = new JobHost(description);
			new LicenseValidator().VerifyLicense();
			// Any exception from Execute ends the command with 1, after printing the exception
			// type and how many streams the job had created.
			try
			{
				new DiscoveryJob().Execute((IJobExecutionHost)host);
			}
			catch (Exception ex)
			{
				Console.WriteLine("discovery of {0} failed: {1}: {2}", args[0], ex.GetType().Name, ex.Message);
				Console.WriteLine("stored streams: {0}", host.StreamCount);
				return 1;
			}

			DiscoveredInterface[] interfaces;
			// The result stream holds a DataContract-serialized array of DiscoveredInterface.
			using (var stream = new MemoryStream(host.Stored(ResultStream)))
				interfaces = (DiscoveredInterface[])new DataContractSerializer(typeof(DiscoveredInterface[])).ReadObject(stream);

			Console.WriteLine("{0} interfaces of {1} (SNMP {2}):", interfaces.Length, args[0], v3 ? "v3" : "v2c");
			foreach (var i in interfaces)
				Console.WriteLine("  {0,3} {1,-20} {2,-6} alias=\"{3}\" type={4} mac={5} speed={6} admin={7} oper={8}",
					i.InterfaceIndex, i.InterfaceName, i.IfName, i.InterfaceAlias, i.InterfaceType, i.PhysicalAddress, i.InterfaceSpeed, i.AdminStatus, i.OperStatus);
			return 0;
		}

		/// <summary>
		/// The job engine's side of one job: serves its description and keeps the streams it writes.
		/// </summary>
		private sealed class JobHost : IJobExecutionHost, IJobDescriptionService, IJobResultStorage
		{
			/// <summary>
			/// Streams are kept by name; creating a name twice replaces the earlier stream.
			/// </summary>
			private readonly Dictionary<string, MemoryStream> streams = new Dictionary<string, MemoryStream>();

			public JobHost(JobDescription description)
			{
				JobDescription = description;
			}

			public JobDescription JobDescription { get; }

			public int StreamCount => streams.Count;

			public T GetHostService<T>()
			{
				// Only the interfaces this class implements are served, by itself; any other type
				// gets default, which is null for reference types.
				return this is T service ? service : default(T);
			}

			/// <summary>
			/// Termination requests are ignored.
			/// </summary>
			public void RequestTermination()
			{
			}

			public Stream CreateStream(string streamName)
			{
				// The stream is both kept and handed to the job for writing. MemoryStream.ToArray
				// still works after the job disposes it, so Stored can read it later.
				return streams[streamName] = new MemoryStream();
			}

			public byte[] Stored(string streamName)
			{
				return streams[streamName].ToArray();
			}
		}
	}
}
