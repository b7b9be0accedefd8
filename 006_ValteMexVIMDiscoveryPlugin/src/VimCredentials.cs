/*
 * Serializable data contract holding one credential set: a numeric Id, a login name and a
 * password, each exported as a DataMember.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace ValteMex.VIM.DiscoveryPlugin
{
    [Serializable]
    [DataContract(Name = "VimCredentials", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class VimCredentials
    {
        [DataMember]
        public long Id { get; set; }

        [DataMember]
        public string Login { get; set; }

        [DataMember]
        public string Password { get; set; }
    }
}
