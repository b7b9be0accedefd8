/*
 * Serializable data contract pairing a numeric Id with a service Uri string, both exported as
 * DataMembers.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace ValteMex.VIM.DiscoveryPlugin
{
    [Serializable]
    [DataContract(Name = "VimServiceUri", Namespace = "http://schemas.valtemex.com/2008/Virtualization")]
    public class VimServiceUri
    {
        [DataMember]
        public long Id { get; set; }

        [DataMember]
        public string Uri { get; set; }
    }
}
