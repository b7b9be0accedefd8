namespace VimApi {
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [XmlTypeAttribute(Namespace="urn:vim25")]
    public partial class ManagedObjectReference {
        
        /// <remarks/>
        [XmlAttributeAttribute()]
        public string type { get; set; }
        
        /// <remarks/>
        [XmlTextAttribute()]
        public string Value { get; set; }
    }
    
    /// <remarks/>
    [XmlTypeAttribute(Namespace="urn:vim25")]
    public partial class ServiceContent {
        
        /// <remarks/>
        public ManagedObjectReference rootFolder { get; set; }
        
        /// <remarks/>
        public ManagedObjectReference propertyCollector { get; set; }
        
        /// <remarks/>
        public AboutInfo about { get; set; }
        
        /// <remarks/>
        public ManagedObjectReference sessionManager { get; set; }
        
        /// <remarks/>
        public ManagedObjectReference perfManager { get; set; }
    }
    
    /// <remarks/>
    [XmlTypeAttribute(Namespace="urn:vim25")]
    public partial class AboutInfo {
        
        /// <remarks/>
        public string name { get; set; }
        
        /// <remarks/>
        public string fullName { get; set; }
        
        /// <remarks/>
        public string version { get; set; }
        
        /// <remarks/>
        public string apiType { get; set; }
    }
    
    /// <remarks/>
    [XmlTypeAttribute(Namespace="urn:vim25")]
    public partial class UserSession {
    }
}
