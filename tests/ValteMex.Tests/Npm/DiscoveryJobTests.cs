/*
 * Drives DiscoveryJob end to end through NpmJobHost. Describe builds a job description that points
 * at an SNMP plug-in assembly in the test output folder and attaches the credential as XML.
 * Discover runs the job on that host, and Stored reads the NPM.Job.resultInfo stream back with a
 * DataContractSerializer as a DiscoveredInterface array. The tests check the interfaces stored for
 * SNMPv2c, that SNMPv3 succeeds with the matching digest and throws with the other one, and that a
 * wrong community throws a timeout and writes no stream.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Security;
using ValteMex.JobEngine.Serialization;
using ValteMex.NPM.Common.Models.Discovery;
using ValteMex.NPM.Jobs;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Credentials;
using Xunit;
using FlatCredential = ValteMex.Orion.Core.Common.Models.SnmpCredentialsV2;

namespace ValteMex.Tests.Npm
{
	public class DiscoveryJobTests
	{
		/// <summary>
		/// Runs the job against the SNMP agent stand-in plug-in and its devices.xml (127.0.0.1:161).
		/// </summary>
		private static NpmJobHost Discover(SNMPVersion version, FlatCredential credential)
		{
			// Describe and Execute are kept apart so a test can call Execute itself and still
			// inspect the host after it throws, as the wrong-community test does.
			var host = Describe(version, credential);
			new DiscoveryJob().Execute((IJobExecutionHost)host);
			return host;
		}

		private static NpmJobHost Describe(SNMPVersion version, FlatCredential credential)
		{
			var description = DiscoveryJob.CreateJobDescription(new DiscoveryJobDescription
			{
				IPAddress = "127.0.0.1",
				SNMPPort = 161,
				SNMPTimeout = 500,
				SNMPVersion = version,
				NPMPluginAssemblyName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NpmSnmp.dll"),
				NPMPluginTypeName = "ValteMex.Stubs.NpmSnmp.SnmpInterfaceDiscovery"
			});
			// The credential is set after CreateJobDescription and is carried as the XML text of
			// the flat credential in the Data property.
			description.Credential = new CredentialBase { Data = SerializationHelper<FlatCredential>.ToXmlString(credential) };
			return new NpmJobHost(description);
		}

		private static DiscoveredInterface[] Stored(NpmJobHost host)
		{
			// MemoryStream.ToArray copies the whole written buffer whatever the stream's position,
			// so reading starts at the beginning. A missing key throws KeyNotFoundException, which
			// fails the test if the job stored nothing.
			using (var stream = new MemoryStream(host.Streams["NPM.Job.resultInfo"].ToArray()))
				return (DiscoveredInterface[])new DataContractSerializer(typeof(DiscoveredInterface[])).ReadObject(stream);
		}

		/// <summary>
		/// Only the authentication type and password vary. The user name and the AES128 privacy
		/// settings stay fixed, so a failure points at the digest.
		/// </summary>
		private static FlatCredential V3(SNMPv3AuthenticationType auth, string authPassword) => new FlatCredential
		{
			SNMPv3UserName = "netops",
			SNMPv3AuthType = auth,
			SNMPv3AuthPassword = authPassword,
			SNMPv3PrivacyType = SNMPv3PrivacyType.AES128,
			SNMPv3PrivacyPassword = "priv-pass-1"
		};

		[Fact]
		public void DiscoveryJob_StoresTheInterfacesThePluginFinds()
		{
			var interfaces = Stored(Discover(SNMPVersion.SNMP2c, new FlatCredential { CommunityString = "public" }));

			// Index 1 of the array is the second interface, the one with interface index 2.
			Assert.Equal(new[] { 1, 2, 3, 10, 20 }, interfaces.Select(i => i.InterfaceIndex));
			Assert.Equal("GigabitEthernet0/2", interfaces[1].InterfaceName);
			Assert.Equal(2, interfaces[1].OperStatus);
			Assert.Equal(1000000000m, interfaces[0].InterfaceSpeed);
		}

		[Fact]
		public void DiscoveryJob_BuildsSnmpV3CredentialsFromTheFlatCredential()
		{
			// Five interfaces with SHA1 is the same count as the SNMPv2c test, so the v3 path
			// reaches the same data.
			Assert.Equal(5, Stored(Discover(SNMPVersion.SNMP3, V3(SNMPv3AuthenticationType.SHA1, "auth-pass-1"))).Length);

			// The same password with MD5 instead of SHA1 is expected to raise an
			// InvalidOperationException that names the digest, not a timeout.
			var ex = Assert.Throws<InvalidOperationException>(() => Discover(SNMPVersion.SNMP3, V3(SNMPv3AuthenticationType.MD5, "auth-pass-1")));
			Assert.Contains("wrong digest", ex.Message);
		}

		[Fact]
		public void DiscoveryJob_WrongCommunityFailsAndStoresNothing()
		{
			var host = Describe(SNMPVersion.SNMP2c, new FlatCredential { CommunityString = "private" });
			// Execute is called directly, not through Discover, so the host is still at hand after
			// the exception.
			Assert.Throws<TimeoutException>(() => new DiscoveryJob().Execute((IJobExecutionHost)host));
			// Not even an empty stream is created, so a failed job leaves no partial result.
			Assert.Empty(host.Streams);
		}
	}
}
