/*
 * Calls to the vim25 SOAP service from the VimService client, which derives from
 * SoapHttpClientProtocol. Each method hands the operation name and its arguments to Invoke, which
 * sends a wrapped, literal request in the urn:vim25 namespace. Where a reply is expected, the
 * method casts the first element of the results. Every call passes _this as its first argument.
 */
namespace VimApi {
    using System.Xml.Serialization;
    using System.Web.Services.Protocols;
    using System.Web.Services.Description;
    
    
    public partial class VimService {
        
        /// <remarks>The caller sets Url to the server's SDK endpoint.</remarks>
        public VimService() {
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("urn:vim25/5.5", RequestNamespace="urn:vim25", ResponseNamespace="urn:vim25", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute("returnval")]
        public ServiceContent RetrieveServiceContent(ManagedObjectReference _this) {
            // Invoke serializes the object array by position, so its order must follow the
            // parameter order of the method.
            object[] results = this.Invoke("RetrieveServiceContent", new object[] {
                        _this});
            // The returnval element arrives as the first element of the results array, and the
            // cast throws if it holds another type.
            return ((ServiceContent)(results[0]));
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("urn:vim25/5.5", RequestNamespace="urn:vim25", ResponseNamespace="urn:vim25", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute("returnval")]
        public UserSession Login(ManagedObjectReference _this, string userName, string password, string locale) {
            // The credentials and locale go in the same order as the method's parameters, after
            // _this.
            object[] results = this.Invoke("Login", new object[] {
                        _this,
                        userName,
                        password,
                        locale});
            return ((UserSession)(results[0]));
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("urn:vim25/5.5", RequestNamespace="urn:vim25", ResponseNamespace="urn:vim25", Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void Logout(ManagedObjectReference _this) {
            // Logout returns nothing, so the results array from Invoke is not kept.
            this.Invoke("Logout", new object[] {
                        _this});
        }
    }
}
