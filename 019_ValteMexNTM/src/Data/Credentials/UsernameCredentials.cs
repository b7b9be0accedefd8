using System;
using System.Runtime.Serialization;
using ValteMex.Orion.Core.SharedCredentials;
using ValteMex.Orion.Topology.Common;

namespace ValteMex.NTM.Data.Credentials
{
    /// <summary>
    /// A user name and password, for WMI or, with IsVimCredential, for VMware.
    /// </summary>
    [Serializable]
    [DataContract(Namespace = WCFSettings.NTMDataContractNamespace)]
    public class UsernameCredentials : Credential
    {
        [DataMember]
        public string Username { get; set; }

        [DataMember]
        public string Password { get; set; }

        [DataMember]
        public bool IsVimCredential { get; set; }
    }
}
