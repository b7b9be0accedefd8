/*
 * Protocol context that keeps its connection data in the base class's InternalProperties
 * dictionary instead of fields: service URI and id, login and connection flags, username, password
 * and credential id. The constructor registers one typed property per value under a key built from
 * PREFIX. Each accessor reads or writes that entry's Value with a cast, so keys in the constructor
 * and accessors must match exactly. VimInventory reads Uri as a format pattern and
 * SuccessfullyLogged to decide whether inventory runs.
 */
using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Protocols;

namespace ValteMex.VIM.DiscoveryPlugin.Model
{
    public class VMwareVSphereService : DiscoveredProtocolContextBase
    {
        private const string PREFIX = "VIM.VMwareVSphereService.";

        public override string ElementName
        {
            get { return "VIM.VMwareVSphereService"; }
        }

        public VMwareVSphereService()
        {
            // The dictionary key uses the accessor's name, while the property itself gets a
            // lower-camel name. For example, Uri is keyed "VIM.VMwareVSphereService.Uri" and named
            // "VIM.VMwareVSphereService.uri".
            InternalProperties.Add(PREFIX + "Uri", new DiscoveredPropertyOfT<string>(PREFIX + "uri"));
            InternalProperties.Add(PREFIX + "UriId", new DiscoveredPropertyOfT<long>(PREFIX + "uriId"));
            // Indicates that credential had successfully logged into server
            InternalProperties.Add(PREFIX + "SuccessfullyLogged", new DiscoveredPropertyOfT<bool>(PREFIX + "successfullyLogged"));
            // Indicates that server had successfully connected to server
            InternalProperties.Add(PREFIX + "SuccessfullyConnected", new DiscoveredPropertyOfT<bool>(PREFIX + "successfullyConnected"));
            InternalProperties.Add(PREFIX + "Username", new DiscoveredPropertyOfT<string>(PREFIX + "username"));
            InternalProperties.Add(PREFIX + "Password", new DiscoveredPropertyOfT<string>(PREFIX + "password"));
            // Id of first sucessfuly logged credentials
            InternalProperties.Add(PREFIX + "CredentialId", new DiscoveredPropertyOfT<long?>(PREFIX + "credentialId"));
        }

        public long? CredentialId
        {
            // Cast to long?, so a null Value reads as null, unlike UriId, where casting null to
            // long throws.
            get { return (long?)InternalProperties[PREFIX + "CredentialId"].Value; }
            set { InternalProperties[PREFIX + "CredentialId"].Value = value; }
        }
        
        public string Username
        {
            get { return (string)InternalProperties[PREFIX + "Username"].Value; }
            set { InternalProperties[PREFIX + "Username"].Value = value; }
        }

        public string Password
        {
            get { return (string)InternalProperties[PREFIX + "Password"].Value; }
            set { InternalProperties[PREFIX + "Password"].Value = value; }
        }

        public bool SuccessfullyLogged
        {
            get { return (bool)InternalProperties[PREFIX + "SuccessfullyLogged"].Value; }
            set { InternalProperties[PREFIX + "SuccessfullyLogged"].Value = value; }
        }

        public bool SuccessfullyConnected
        {
            get { return (bool)InternalProperties[PREFIX + "SuccessfullyConnected"].Value; }
            set { InternalProperties[PREFIX + "SuccessfullyConnected"].Value = value; }
        }

        public string Uri
        {
            get { return (string)InternalProperties[PREFIX + "Uri"].Value; }
            set { InternalProperties[PREFIX + "Uri"].Value = value; }
        }

        public long UriId
        {
            get { return (long)InternalProperties[PREFIX + "UriId"].Value; }
            set { InternalProperties[PREFIX + "UriId"].Value = value; }
        }

        /// <summary>
        /// Protocol type
        /// </summary>
        public override string ProtocolType
        {
            // The protocol type string is the same as ElementName.
            get { return ElementName; }
        }
    }
}
