/*
 * Checks the VMware connection classes against a local SOAP server that
 * VMwareTestSupport.StartServer starts from an inventory file or inline inventory text. The Vim25
 * test logs in to an ESX inventory and reads its service content. It then hands the cookies to a
 * second connection that logs the shared session out, and expects Disconnect on the first
 * connection still to succeed. The Vim2 test connects and logs in as separate steps against a
 * vCenter inventory, then builds a Vim25 connection from it, after which the Vim2 logout fails.
 * Other tests cover refused logins, the certificate policy and the supported API versions.
 */
using System;
using System.Web.Services.Protocols;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util;
using ValteMex.VIM.VMware.Util.SSLPolicy;
using ValteMex.VIM.VMware.Util.VMwareService;
using Xunit;

namespace ValteMex.Tests.VMware
{
	// alone after the others: under Mono the first SOAP call in the test domain leaves ConfigurationManager.AppSettings
	// empty, which the Hyper-V tests read (see Discovery/DiscoveryTestSupport.cs)
	[Collection("Alone")]
	public class ConnectionTests
	{
		[Fact]
		public void Vim25ConnectionLogsInToEsxAndSharesItsSession()
		{
			using (var server = VMwareTestSupport.StartServer("esx.xml"))
			{
				var connection = new VMwareVim25Connection("ServiceInstance");
				// For Vim25, Connect also logs in; the Vim2 test below needs a separate Login
				// call.
				connection.Connect(10000, server.SdkUrl(), "root", "esx-secret");

				Assert.Equal(ConnectionState.Connected, connection.State);
				// Root and PerfManager hold the references read from the ESX inventory's service
				// content.
				Assert.Equal("ha-folder-root", connection.Root.Value);
				Assert.Equal("ha-perfmgr", connection.PerfManager.Value);
				AboutInfo about = connection.ParseServiceContent();
				Assert.Equal("VMware ESXi", about.ProductName);
				Assert.Equal("5.5.0", about.ProductVersion);
				Assert.Equal(InfrastructureType.Esx, about.InfrastuctureType);

				// a plug-in domain reuses the session by its cookie and may log it out
				var shared = VMwareVim25Connection.CreateFrom(server.SdkUrl(), connection.GetCookieCollection(), 10000);
				Assert.Equal(ConnectionState.Connected, shared.State);
				shared.Logout();
				shared.DisposeContent();
				// DisposeContent clears the service content, so Root then reads null.
				Assert.Null(shared.Root);

				// the session is gone: Disconnect's own logout fails, is only logged, and it still disconnects
				connection.Disconnect();
				Assert.Equal(ConnectionState.Disconnected, connection.State);
				Assert.Null(connection.Service);
			}
		}

		[Fact]
		public void Vim2ConnectionReadsVCenterAndHandsItsCookiesToVim25()
		{
			using (var server = VMwareTestSupport.StartServer("vcenter.xml"))
			{
				var connection = new VMwareVim2Connection("ServiceInstance");
				connection.Connect(10000, server.SdkUrl());
				// Connecting without logging in leaves the state Disconnected.
				Assert.Equal(ConnectionState.Disconnected, connection.State);
				connection.Login("administrator@vsphere.local", "vc-secret");

				AboutInfo about = connection.ParseServiceContent();
				Assert.Equal(InfrastructureType.VCenter, about.InfrastuctureType);
				// Both assertions pass on the same value, so VCenter and VirtualCenter are two
				// names for one enum value.
				Assert.Equal(InfrastructureType.VirtualCenter, about.InfrastuctureType);
				Assert.Equal("VMware vCenter Server 5.5.0 build-1750787", about.FullName);

				var vim25 = VMwareVim25Connection.CreateFrom(connection, "ServiceInstance");
				Assert.Equal("group-d1", vim25.Root.Value);
				vim25.Logout();
				// Logging out through the Vim25 connection ended the shared session, so the Vim2
				// logout fails with a SoapException.
				Assert.Throws<SoapException>(() => connection.Logout());
				connection.Disconnect();
			}
		}

		[Fact]
		public void ConnectFailsOnWrongPasswordOrServiceReference()
		{
			using (var server = VMwareTestSupport.StartServer("vcenter.xml"))
			{
				var connection = new VMwareVim25Connection("ServiceInstance");
				var ex = Assert.Throws<SoapException>(() => connection.Connect(10000, server.SdkUrl(), "administrator@vsphere.local", "wrong"));
				Assert.Contains("incorrect user name or password", ex.Message);
				// A failed login leaves the state Disconnected and keeps no cookies.
				Assert.Equal(ConnectionState.Disconnected, connection.State);
				Assert.Empty(connection.GetCookieCollection());

				// An unknown service instance name already fails at Connect.
				Assert.Throws<SoapException>(() => new VMwareVim2Connection("NoSuchInstance").Connect(10000, server.SdkUrl()));
				// A connection that never connected parses to the default AboutInfo type instead
				// of throwing.
				Assert.Equal(new AboutInfo().InfrastuctureType, new VMwareVim2Connection().ParseServiceContent().InfrastuctureType);
			}
		}

		[Fact]
		public void CertificatePolicyAcceptsOnlyACertificateWithoutProblem()
		{
			// A nonzero validation problem must be refused, and only 0 is accepted.
			const int untrustedRoot = unchecked((int)0x800B0109);
			Assert.False(new TrustAllCertificatePolicy().CheckValidationResult(null, null, null, untrustedRoot));
			Assert.True(new TrustAllCertificatePolicy().CheckValidationResult(null, null, null, 0));
		}

		[Fact]
		public void SupportedVersionsComeFromVersionsDocumentElseWsdl()
		{
			// Given the vimService URL, the ESX server reports exactly one version, Vim25.
			using (var server = VMwareTestSupport.StartServer("esx.xml"))
				Assert.Equal(VmwareServiceVersion.Vim25, Assert.Single(VmwareVersionUtil.GetSupportedVersions(server.SdkUrl() + "/vimService")));

			// An inline vim2 inventory for an older host; the test name says the Vim2 result then
			// comes from the WSDL.
			const string oldHost = "<inventory apiNamespace='urn:vim2'><about fullName='VMware ESX Server 3.0.2' apiType='HostAgent'/></inventory>";
			using (var server = VMwareTestSupport.StartServer(oldHost))
			{
				Assert.Equal(VmwareServiceVersion.Vim2, Assert.Single(VmwareVersionUtil.GetSupportedVersions(server.SdkUrl())));
				// A wrong path and a closed port both give an empty list, while a null URL throws.
				Assert.Empty(VmwareVersionUtil.GetSupportedVersions(server.SdkUrl().Replace("/sdk", "/api")));
			}
			Assert.Empty(VmwareVersionUtil.GetSupportedVersions("http://127.0.0.1:1/sdk"));
			Assert.Throws<ArgumentNullException>(() => VmwareVersionUtil.GetSupportedVersions(null));
		}
	}
}
