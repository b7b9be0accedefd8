/*
 * A discovery feature that stores its vSphere data in the base class's InternalProperties
 * collection instead of in fields. The constructor registers one typed property for each value
 * under PREFIX plus a name. Each accessor reads or writes the Value stored under that same key and
 * casts it to the property's type, so the constructor and the accessors must use identical key
 * strings. The three address lists start empty, which lets callers Clear and AddRange them without
 * first checking for null.
 */
namespace ValteMex.VIM.DiscoveryPlugin.Model
{
    using ValteMex.Orion.Discovery.Contract;
    using ValteMex.Orion.Discovery.Contract.Features;
    using System.Collections.Generic;
    using System.Net;

    public class VMwareVSphereDevice : DiscoveredFeatureBase
    {
        /// <summary>
        /// Prefix shared by every InternalProperties key and property name below, so these entries
        /// stay apart from other features' entries.
        /// </summary>
        private const string PREFIX = "VIM.VMwareVSphereDevice.";

        public override string ElementName
        {
            get { return "VIM.VMwareVSphereDevice"; }
        }

        public VMwareVSphereDevice()
            : base()
        {
            // The second argument is the name given to the discovered property; for several
            // entries its casing differs from the dictionary key, and the accessors look values up
            // only by the key.
            this.InternalProperties.Add(PREFIX + "IsESX", new DiscoveredPropertyOfT<bool?>(PREFIX + "isESX"));
            this.InternalProperties.Add(PREFIX + "ParentVcenterIP", new DiscoveredPropertyOfT<string>(PREFIX + "parentVcenterIP"));
            this.InternalProperties.Add(PREFIX + "IpAddresses", new DiscoveredPropertyOfT<List<string>>(PREFIX + "ipAddresses"));
            this.InternalProperties.Add(PREFIX + "IpAddressesValid", new DiscoveredPropertyOfT<List<IPAddress>>(PREFIX + "ipAddressesValid"));
            this.InternalProperties.Add(PREFIX + "IpAddressesForConsole", new DiscoveredPropertyOfT<List<IPAddress>>(PREFIX + "IpAddressesForConsole"));
            this.InternalProperties.Add(PREFIX + "ProductVersion", new DiscoveredPropertyOfT<string>(PREFIX + "productVersion"));
            this.InternalProperties.Add(PREFIX + "ProductName", new DiscoveredPropertyOfT<string>(PREFIX + "ProductName"));
            this.InternalProperties.Add(PREFIX + "SubItemsAlreadyGenerated", new DiscoveredPropertyOfT<bool>(PREFIX + "SubItemsAlreadyGenerated"));

            // The lists are assigned through the property setters, so they end up stored in
            // InternalProperties rather than in fields.
            IpAddresses = new List<string>();
            IpAddressesValid = new List<IPAddress>();
            IpAddressesForConsole = new List<IPAddress>();
        }

        /// <summary>
        /// Typed IPAddress list, stored apart from the string list IpAddresses; the probe failure
        /// path in VimDetection resets only the string list.
        /// </summary>
        public List<IPAddress> IpAddressesForConsole
        {
            get { return (List<IPAddress>)this.InternalProperties[PREFIX + "IpAddressesForConsole"].Value; }
            set { this.InternalProperties[PREFIX + "IpAddressesForConsole"].Value = value; }
        }

        public List<string> IpAddresses
        {
            get { return (List<string>)this.InternalProperties[PREFIX + "IpAddresses"].Value; }
            set { this.InternalProperties[PREFIX + "IpAddresses"].Value = value; }
        }

        public List<IPAddress> IpAddressesValid
        {
            get { return (List<IPAddress>)this.InternalProperties[PREFIX + "IpAddressesValid"].Value; }
            set { this.InternalProperties[PREFIX + "IpAddressesValid"].Value = value; }
        }

        public string ProductVersion
        {
            get { return (string)this.InternalProperties[PREFIX + "ProductVersion"].Value; }
            set { this.InternalProperties[PREFIX + "ProductVersion"].Value = value; }
        }

        public string ProductName
        {
            get { return (string)this.InternalProperties[PREFIX + "ProductName"].Value; }
            set { this.InternalProperties[PREFIX + "ProductName"].Value = value; }
        }

        /// <summary>
        /// Stored as a string, not as an IPAddress; the probe failure path sets it to an empty
        /// string.
        /// </summary>
        public string ParentVcenterIP
        {
            get { return (string)this.InternalProperties[PREFIX + "ParentVcenterIP"].Value; }
            set { this.InternalProperties[PREFIX + "ParentVcenterIP"].Value = value; }
        }

        /// <summary>
        /// Three-state flag: true for an ESXi host, false for a vCenter and null when the kind is
        /// unknown, as VimDetection sets it.
        /// </summary>
        public bool? IsESX
        {
            get { return (bool?)this.InternalProperties[PREFIX + "IsESX"].Value; }
            set { this.InternalProperties[PREFIX + "IsESX"].Value = value; }
        }

        /// <summary>
        /// Unlike the other properties, no value is assigned to this one in the constructor.
        /// </summary>
        public bool SubItemsAlreadyGenerated
        {
            get { return (bool)this.InternalProperties[PREFIX + "SubItemsAlreadyGenerated"].Value; }
            set { this.InternalProperties[PREFIX + "SubItemsAlreadyGenerated"].Value = value; }
        }
    }
}
