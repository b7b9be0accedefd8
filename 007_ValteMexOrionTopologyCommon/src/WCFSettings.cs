namespace ValteMex.Orion.Topology.Common
{
    /// <summary>
    /// Holds the WCF service and data contract namespace URIs; TopologyConnectionType refers to the
    /// data contract one.
    /// </summary>
    public static class WCFSettings
    {
        public const string NTMServiceContractNamespace = @"http://www.valtemex.com/NTM/ServiceContract/2012/03";
        public const string NTMDataContractNamespace = @"http://www.valtemex.com/NTM/DataContract/2012/03";
    }
}
