/*
 * Settings for one DiscoveryJob, stored as XML in the job description; the plugin fields name the
 * assembly path and type that Execute loads, and the rest configure the SNMP query.
 */
using ValteMex.Orion.Core.Common.Models;

namespace ValteMex.NPM.Jobs {
  public class DiscoveryJobDescription {
    #region Properties

    public string IPAddress { get; set; }
    public uint SNMPPort { get; set; }
    public int SNMPTimeout { get; set; }
    public SNMPVersion SNMPVersion { get; set; }
    public string NPMPluginTypeName { get; set; }
    public string NPMPluginAssemblyName { get; set; }
    public string SysObjectId { get; set; }
    public bool DoFullDiscovery { get; set; }

    #endregion
  }
}
