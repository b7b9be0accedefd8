/*
 * Exercises UcsJob and UcsConnection against a local UCS manager server. StartUcsManager starts it
 * on a free port from a sample inventory file. Poll wraps the requests in one job description,
 * runs UcsJob through NpmJobHost and reads the NPM.Job.resultInfo stream back with XmlSerializer
 * as UcsJobResults. The tests check one successful poll's inventory counts and event filtering,
 * that each request in a batch fails or succeeds on its own, how TryConnect tells a good login
 * from a refused one and from no listener, and how distinguished names are matched.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using ValteMex.JobEngine;
using ValteMex.NPM.Jobs;
using ValteMex.NPM.UCS;
using Xunit;

namespace ValteMex.Tests.Npm
{
	public class UcsTests
	{
		private static UcsJobResults Poll(params UcsRequest[] requests)
		{
			// All requests go into one job, so a single UcsJobResults comes back and the tests
			// index its results in request order.
			var host = new NpmJobHost(UcsJob.CreateJobDescription(new UcsJobDescription { Requests = requests.ToList() }));
			new UcsJob().Execute((IJobExecutionHost)host);
			// This result stream is read with XmlSerializer, unlike DiscoveryJob's, which is read
			// with DataContractSerializer, so the two jobs store results in different formats.
			using (var stream = new MemoryStream(host.Streams["NPM.Job.resultInfo"].ToArray()))
				return (UcsJobResults)new XmlSerializer(typeof(UcsJobResults)).Deserialize(stream);
		}

		private static UcsRequest Request(int port, string password) =>
			new UcsRequest { IP = "127.0.0.1", Port = port, Login = "admin", Password = password };

		[Fact]
		public void UcsJob_StoresTheManagersInventoryAndTheDaysEvents()
		{
			int port;
			// The server is disposed when the block ends, and its port comes back through the out
			// parameter.
			using (NpmJobHost.StartUcsManager(out port))
			{
				var result = Poll(Request(port, "ucs-secret")).Results.Single();

				// ErrorMessage is passed as the assertion message, so a failed poll shows its
				// reason.
				Assert.True(result.ResultType == UcsResultType.Success, result.ErrorMessage);
				Assert.Equal("ucs-lab", result.Manager.Name);
				Assert.Equal("2026-12-15T10:15:30.000", result.Manager.Attributes["currentTime"]);
				Assert.Equal(new[] { "esx-01", "esx-02", "sys/chassis-2/blade-1" }, result.Blades.Select(b => b.Name));
				Assert.Equal("inoperable", result.Blades[2].Attributes[UcsAttributes.Blade.operState]);
				// Counts in order: 2 chassis, 4 fans, 4 PSUs, 2 switches, 2 management interfaces
				// and 3 chassis-to-switch links.
				Assert.Equal(new[] { 2, 4, 4, 2, 2, 3 }, new[] { result.Chassis, result.Fans, result.Psus, result.Switches, result.MgmtIfs, result.ChassisToSwitch }.Select(l => l.Count));
				Assert.All(result.Fans, f => Assert.Equal("equipmentFan", f.Type));
				// Only the events created since midnight of the manager's own day.
				Assert.Equal(new[] { "9002", "9003" }, result.Events.Select(e => e.Attributes[UcsAttributes.Event.id]));
			}
		}

		[Fact]
		public void UcsJob_RefusedOrUnreachableManagerFailsAloneWithItsMessage()
		{
			int port;
			using (NpmJobHost.StartUcsManager(out port))
			{
				// Three requests: a wrong password, the right password to the same server, and a
				// free port with nothing listening. The middle one must still succeed.
				var results = Poll(Request(port, "wrong"), Request(port, "ucs-secret"), Request(VMware.VMwareTestSupport.FreePort(), "ucs-secret")).Results;

				Assert.Equal(new[] { UcsResultType.Failed, UcsResultType.Success, UcsResultType.Failed }, results.Select(r => r.ResultType).ToArray());
				// The error reply's description, then the reply itself.
				Assert.StartsWith("Authentication failed", results[0].ErrorMessage);
				// The error code text comes from the raw reply, which is appended after the
				// description.
				Assert.Contains("errorCode=\"551\"", results[0].ErrorMessage);
				// A failed result still carries an empty blade list rather than null, because
				// Assert.Empty throws on null.
				Assert.Empty(results[0].Blades);
				Assert.Equal(3, results[1].Blades.Count);
				// No exact message is expected for the unreachable port, only that one is present.
				Assert.False(string.IsNullOrEmpty(results[2].ErrorMessage));
			}
		}

		[Fact]
		public void UcsConnection_TryConnectTellsLoginFromRefusalAndNoAnswer()
		{
			int port;
			using (NpmJobHost.StartUcsManager(out port))
			{
				string address = UcsSystem.CreateFullIP("127.0.0.1", port);
				using (var good = new UcsConnection(address, "monitor", "read-only", false))
				{
					// Here TryConnect goes through UcsSystem; below it is called on the connection
					// directly, and both return the same status enum.
					Assert.Equal(UCSConnectionStatusEnum.LoggedSucessfully, new UcsSystem(good).TryConnect());
					Assert.True(good.Connected());
				}
				// ucs-secret is admin's password, so monitor with it must give LoginFailed, not
				// UnableToConnect.
				using (var refused = new UcsConnection(address, "monitor", "ucs-secret", false))
					Assert.Equal(UCSConnectionStatusEnum.LoginFailed, refused.TryConnect());
				// A free port with no listener gives UnableToConnect.
				using (var absent = new UcsConnection(UcsSystem.CreateFullIP("127.0.0.1", VMware.VMwareTestSupport.FreePort()), "admin", "ucs-secret", false))
					Assert.Equal(UCSConnectionStatusEnum.UnableToConnect, absent.TryConnect());
			}
		}

		[Fact]
		public void GetObjectsByDN_KeepsTheDnAndItsDescendantsOnly()
		{
			// sys/chassis-10/psu-1 starts with the text sys/chassis-1 but is not a descendant, so
			// matching must stop at the slash boundary.
			var items = new[] { "sys", "sys/chassis-1", "sys/chassis-1/psu-2", "sys/chassis-10/psu-1" }
				.Select(dn => new ManagedObject { Attributes = new SerializableDictionary<string, string> { { "dn", dn } } });

			Assert.Equal(new[] { "sys/chassis-1", "sys/chassis-1/psu-2" },
				UcsSystem.GetObjectsByDN(items, "sys/chassis-1").Select(o => o.DistinguishedName));
			Assert.True(UcsSystem.IsDescendantDN("sys/chassis-1/psu-2", "sys/chassis-1"));
			// An ancestor does not count as a descendant: the relation runs one way only.
			Assert.False(UcsSystem.IsDescendantDN("sys", "sys/chassis-1"));
		}
	}
}
