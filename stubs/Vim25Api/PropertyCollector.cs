// Stand-in for VMware's vSphere (urn:vim25) SOAP client proxy, continued: the property collector's
// RetrieveProperties call and its types, as the VMware discovery reader (018) calls them.
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace Vim25Api
{
    public partial class VimService
    {
        /// <summary>
        /// The properties of the objects the filter's object specs reach, for the property specs' types.
        /// </summary>
        [SoapDocumentMethod("urn:vim25/4.1", RequestNamespace = "urn:vim25", ResponseNamespace = "urn:vim25", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [XmlInclude(typeof(HostVirtualNic[]))]
        [XmlInclude(typeof(PhysicalNic[]))]
        [XmlInclude(typeof(HostPortGroup[]))]
        [XmlInclude(typeof(HostHostBusAdapter[]))]
        [XmlInclude(typeof(GuestNicInfo[]))]
        [XmlInclude(typeof(VirtualDevice[]))]
        [XmlInclude(typeof(VirtualMachineConfigInfoDatastoreUrlPair[]))]
        [XmlInclude(typeof(ManagedObjectReference))]
        [XmlInclude(typeof(HostSystemConnectionState))]
        [XmlInclude(typeof(ManagedEntityStatus))]
        [XmlInclude(typeof(VirtualMachinePowerState))]
        [XmlInclude(typeof(VirtualMachineToolsStatus))]
        [return: XmlElement("returnval")]
        public ObjectContent[] RetrieveProperties(ManagedObjectReference _this, [XmlElement("specSet")] PropertyFilterSpec[] specSet)
        {
            return (ObjectContent[])Invoke("RetrieveProperties", new object[] { _this, specSet })[0];
        }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class PropertyFilterSpec
    {
        [XmlElement("propSet")]
        public PropertySpec[] propSet { get; set; }

        [XmlElement("objectSet")]
        public ObjectSpec[] objectSet { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class PropertySpec
    {
        public string type { get; set; }

        [XmlElement("pathSet")]
        public string[] pathSet { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class ObjectSpec
    {
        public ManagedObjectReference obj { get; set; }

        public bool skip { get; set; }

        [XmlElement("selectSet")]
        public SelectionSpec[] selectSet { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    [XmlInclude(typeof(TraversalSpec))]
    public class SelectionSpec
    {
        public string name { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class TraversalSpec : SelectionSpec
    {
        public string type { get; set; }

        public string path { get; set; }

        public bool skip { get; set; }

        [XmlElement("selectSet")]
        public SelectionSpec[] selectSet { get; set; }
    }

    /// <summary>
    /// This stub has no missingSet, unlike the vSphere ObjectContent, which lists the properties
    /// that could not be read for the object.
    /// </summary>
    [XmlType(Namespace = "urn:vim25")]
    public class ObjectContent
    {
        public ManagedObjectReference obj { get; set; }

        [XmlElement("propSet")]
        public DynamicProperty[] propSet { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class DynamicProperty
    {
        public string name { get; set; }

        public object val { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class HostVirtualNicSpec
    {
        public HostIpConfig ip { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class PhysicalNicSpec
    {
        public HostIpConfig ip { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class HostIpConfig
    {
        public string ipAddress { get; set; }
    }
}
