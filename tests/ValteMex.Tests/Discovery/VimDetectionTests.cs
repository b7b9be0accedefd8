/*
 * Runs VIM detection against a local VMware stub server loaded with an ESX or vCenter inventory
 * file. The tests check the vSphere service protocol and device feature it leaves on the endpoint,
 * and the single activity outcome. The class is in the alone collection, so xUnit does not run it
 * in parallel with the other tests in that collection.
 */
using System.Linq;
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Enums;
using ValteMex.VIM.DiscoveryPlugin;
using ValteMex.VIM.DiscoveryPlugin.Activities;
using ValteMex.VIM.DiscoveryPlugin.Model;
using Xunit;
using static ValteMex.Tests.Discovery.DiscoveryTestSupport;
using static ValteMex.Tests.VMware.VMwareTestSupport;

namespace ValteMex.Tests.Discovery
{
	[Collection(DiscoveryTestSupport.AloneCollection)]
	public class VimDetectionTests
	{
		/// <summary>
		/// The ids differ so the tests can tell which credential ended up on the service.
		/// </summary>
		private static readonly VimCredentials Root = new VimCredentials { Id = 2, Login = "root", Password = "esx-secret" };
		private static readonly VimCredentials Wrong = new VimCredentials { Id = 1, Login = "root", Password = "wrong" };

		[Fact]
		public void Detection_finds_the_esx_host_and_logs_in_with_the_credential_that_fits()
		{
			using (var server = StartServer("esx.xml"))
			{
				var endpoint = Endpoint("127.0.0.1");
				// Wrong is passed before Root, so detection must go on past a failed login to
				// reach the credential that fits, and keep id 2.
				new VimDetection().Run(Context(JobDescription(server.Port, Wrong, Root)), endpoint);

				var service = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
				var device = endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>();
				Assert.True(service.SuccessfullyConnected && service.SuccessfullyLogged);
				Assert.Equal(2L, service.CredentialId);
				Assert.Equal("root", service.Username);
				Assert.Equal(7L, service.UriId);
				Assert.Equal(true, device.IsESX);
				Assert.Equal("VMware ESXi", device.ProductName);
				Assert.Equal("5.5.0", device.ProductVersion);
				Assert.Equal(DiscoveryOutcome.Success, endpoint.ActivityResults.Single().Outcome);
			}
		}

		[Fact]
		public void A_vcenter_reads_as_vcenter_and_a_wrong_password_connects_without_login()
		{
			using (var server = StartServer("vcenter.xml"))
			{
				var endpoint = Endpoint("127.0.0.1");
				// Only the wrong credential is given: the connection works but the login does not,
				// so no credential id is kept and the outcome is EvidenceNotFound.
				new VimDetection().Run(Context(JobDescription(server.Port, Wrong)), endpoint);

				Assert.Equal(false, endpoint.GetFirstFeatureOfType<VMwareVSphereDevice>().IsESX);
				var service = endpoint.GetFirstProtocolOfType<VMwareVSphereService>();
				Assert.True(service.SuccessfullyConnected);
				Assert.False(service.SuccessfullyLogged);
				Assert.Null(service.CredentialId);
				Assert.Equal(DiscoveryOutcome.EvidenceNotFound, endpoint.ActivityResults.Single().Outcome);
			}
		}

		[Fact]
		public void No_service_gives_not_found_and_disabled_discovery_does_nothing()
		{
			var endpoint = Endpoint("127.0.0.1");
			// Nothing listens on a free port, so detection finds no service and leaves the
			// endpoint without protocols or features.
			new VimDetection().Run(Context(JobDescription(FreePort(), Root)), endpoint);
			Assert.Equal(DiscoveryOutcome.NotFound, endpoint.ActivityResults.Single().Outcome);
			Assert.Empty(endpoint.Protocols);
			Assert.Empty(endpoint.Features);

			var disabled = JobDescription(FreePort(), Root);
			// With VIM discovery switched off, detection still records one Success result with its
			// message but adds no protocol.
			disabled.IsDiscoveryForVimEnabled = false;
			endpoint = Endpoint("127.0.0.1");
			new VimDetection().Run(Context(disabled), endpoint);
			Assert.Equal("VIM discovery disabled.", endpoint.ActivityResults.Single().Message);
			Assert.Equal(DiscoveryOutcome.Success, endpoint.ActivityResults.Single().Outcome);
			Assert.Empty(endpoint.Protocols);
		}
	}
}
