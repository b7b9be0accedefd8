// Stand-in for the data types of VMware's vSphere (urn:vim25) SOAP client proxy: the ones the
// VMware utilities read, and those their entities carry as property types.
using System.Xml.Serialization;

namespace Vim25Api
{
    [XmlType(Namespace = "urn:vim25")]
    public class ManagedObjectReference
    {
        [XmlAttribute]
        public string type { get; set; }

        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class ServiceContent
    {
        public ManagedObjectReference rootFolder { get; set; }
        public ManagedObjectReference propertyCollector { get; set; }
        public AboutInfo about { get; set; }
        public ManagedObjectReference sessionManager { get; set; }
        public ManagedObjectReference perfManager { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class AboutInfo
    {
        public string name { get; set; }
        public string fullName { get; set; }
        public string version { get; set; }
        public string apiType { get; set; }
    }

    /// <summary>
    /// UserSession, HostHostBusAdapter, HostPortGroup, VirtualDevice and
    /// VirtualMachineConfigInfoDatastoreUrlPair have no members in this stub, unlike the vSphere
    /// types, which carry data such as a session's key and user name or a device's key.
    /// </summary>
    [XmlType(Namespace = "urn:vim25")]
    public class UserSession
    {
    }

    [XmlType(Namespace = "urn:vim25")]
    public class HostHostBusAdapter
    {
    }

    [XmlType(Namespace = "urn:vim25")]
    public class HostVirtualNic
    {
        public HostVirtualNicSpec spec { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class PhysicalNic
    {
        public string device { get; set; }
        public PhysicalNicSpec spec { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class HostPortGroup
    {
    }

    [XmlType(Namespace = "urn:vim25")]
    public class VirtualMachineConfigInfoDatastoreUrlPair
    {
    }

    [XmlType(Namespace = "urn:vim25")]
    public class GuestNicInfo
    {
        [XmlElement("ipAddress")]
        public string[] ipAddress { get; set; }
    }

    [XmlType(Namespace = "urn:vim25")]
    public class VirtualDevice
    {
    }

    [XmlType(Namespace = "urn:vim25")]
    public enum HostSystemConnectionState { connected, notResponding, disconnected }

    [XmlType(Namespace = "urn:vim25")]
    public enum ManagedEntityStatus { gray, green, yellow, red }

    [XmlType(Namespace = "urn:vim25")]
    public enum SharesLevel { low, normal, high, custom }

    [XmlType(Namespace = "urn:vim25")]
    public enum VirtualMachineToolsStatus { toolsNotInstalled, toolsNotRunning, toolsOld, toolsOk }

    [XmlType(Namespace = "urn:vim25")]
    public enum VirtualMachinePowerState { poweredOff, poweredOn, suspended }

    [XmlType(Namespace = "urn:vim25")]
    public enum DrsBehavior { manual, partiallyAutomated, fullyAutomated }
}
