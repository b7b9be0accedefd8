/*
 * Runs one SNMP interface discovery as a job-engine job and writes the discovered interfaces to a
 * result stream. Execute first fetches the host's description and result-storage services. It then
 * deserializes the settings, loads the discovery plugin by reflection and builds SNMP credentials
 * from the credential XML. The steps share state through the private fields, so ConfigureServices
 * must run before ConfigureDiscovery, and the settings must be read before credentials are parsed.
 */
#region

using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.JobEngine;
using ValteMex.JobEngine.Serialization;
using ValteMex.JobEngine.Streaming;
using ValteMex.NPM.Common.Discovery;
using ValteMex.NPM.Common.Models.Discovery;
using ValteMex.Orion.Core.Common;
using ValteMex.Orion.Core.Common.Models;
using ValteMex.Orion.Core.Models.Credentials;
using SnmpCredentials = ValteMex.Orion.Core.Common.Models.SnmpCredentialsV2;

#endregion

namespace ValteMex.NPM.Jobs {
  public class DiscoveryJob : IJob2 {
    #region Members

    private IJobDescriptionService _jobDescriptionService;
    private DiscoveryJobDescription _jobDescription;
    private IJobResultStorage _jobResultStorage;
    private INpmDiscovery _discovery;
    /// <summary>
    /// Built by ParseCredentials: a v3 object for SNMP3, otherwise a v2 object holding only the
    /// community string.
    /// </summary>
    private ValteMex.Orion.Core.Models.Credentials.SnmpCredentials _credentials;

    #endregion

    #region Static Methods

    /// <summary>
    /// TypeName lets the engine locate and create this class; the settings are stored as XML and
    /// read back by ConfigureDiscovery with the same helper.
    /// </summary>
    public static JobDescription CreateJobDescription(DiscoveryJobDescription settings) {
      return new JobDescription {
        TypeName = typeof (DiscoveryJob).AssemblyQualifiedName,
        JobDetailConfiguration = SerializationHelper<DiscoveryJobDescription>.ToXmlString(settings)
      };
    }

    #endregion

    #region IJob Members

    public void Cancel() {}

    private void ParseCredentials() {
      var jdesCredentials = SerializationHelper<SnmpCredentials>.FromXml(_jobDescriptionService.JobDescription.Credential.Data);

      // Any version other than SNMP3 takes the community-string branch.
      if (_jobDescription.SNMPVersion == SNMPVersion.SNMP3) {
        _credentials = new SnmpCredentialsV3 {
          UserName = jdesCredentials.SNMPv3UserName,
          PrivacyType = jdesCredentials.SNMPv3PrivacyType,
          AuthenticationType = jdesCredentials.SNMPv3AuthType.GetNetType(),
          PrivacyKeyIsPassword = jdesCredentials.SNMPV3PrivKeyIsPwd,
          PrivacyPassword = jdesCredentials.SNMPv3PrivacyPassword,
          AuthenticationPassword = jdesCredentials.SNMPv3AuthPassword,
          AuthenticationKeyIsPassword = jdesCredentials.SNMPV3AuthKeyIsPwd,
        };
      } else {
        _credentials = new ValteMex.Orion.Core.Models.Credentials.SnmpCredentialsV2 { Community = jdesCredentials.CommunityString };
      }
    }

    public void Execute(IJobExecutionHost host) {
      ConfigureServices(host);
      ConfigureDiscovery();

      NpmDiscoveryConfiguration discoveryConfiguration = new NpmDiscoveryConfiguration {
        IPAddress = _jobDescription.IPAddress,
        SNMPCredentials = _credentials,
        SNMPPort = _jobDescription.SNMPPort,
        SNMPTimeout = _jobDescription.SNMPTimeout,
        SNMPVersion = _jobDescription.SNMPVersion,
        SysObjectId = _jobDescription.SysObjectId,
        DoFullDiscovery = _jobDescription.DoFullDiscovery
      };
      // ToArray runs the whole discovery before the result stream is opened, so a plugin failure
      // leaves no stream created.
      var discoveredDiscoveryResults = _discovery.DoDiscovery(discoveryConfiguration).ToArray();
      DataContractSerializer ser = new DataContractSerializer(typeof (DiscoveredInterface[]));
      
      // The stream holds a DataContract-serialized DiscoveredInterface array, so a reader has to
      // deserialize it with that same type.
      using (var resultOutput = _jobResultStorage.CreateStream("NPM.Job.resultInfo")) {
        ser.WriteObject(resultOutput, discoveredDiscoveryResults);
      }
    }

    private void ConfigureDiscovery() {
      _jobDescription = SerializationHelper<DiscoveryJobDescription>.FromXml(_jobDescriptionService.JobDescription.JobDetailConfiguration);

      // Loads the plugin from the configured assembly path; GetType with true throws if the type
      // name is not found, and the cast throws if the type does not implement INpmDiscovery.
      Assembly assembly = Assembly.LoadFrom(_jobDescription.NPMPluginAssemblyName);
      Type type = assembly.GetType(_jobDescription.NPMPluginTypeName, true);
      _discovery = (INpmDiscovery)Activator.CreateInstance(type);

      // Must follow the deserialization above, since ParseCredentials reads SNMPVersion from
      // _jobDescription.
      ParseCredentials();
    }

    private void ConfigureServices(IJobExecutionHost host) {
      if (host == null) {
        throw new ArgumentNullException("host");
      }
      _jobDescriptionService = host.GetHostService<IJobDescriptionService>();
      _jobResultStorage = host.GetHostService<IJobResultStorage>();

      if (_jobDescriptionService == null) {
        throw new NullReferenceException("unable to get jobDescriptionService");
      }

      if (_jobResultStorage == null) {
        throw new NullReferenceException("unable to get jobResultStorage");
      }
    }

    /// <summary>
    /// Only the host overload does work; this overload always throws.
    /// </summary>
    public void Execute(IJobResultStorage output) {
      throw new InvalidProgramException();
    }

    #endregion
  }
}
