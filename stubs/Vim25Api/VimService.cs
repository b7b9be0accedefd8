// Stand-in for VMware's vSphere (urn:vim25) SOAP client proxy: only the calls the VMware
// utilities make, as real SOAP 1.1 document/literal calls through SoapHttpClientProtocol.
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace Vim25Api
{
    [WebServiceBinding(Name = "VimBinding", Namespace = "urn:vim25")]
    public partial class VimService : SoapHttpClientProtocol
    {
        /// <remarks>The caller sets Url to the server's SDK endpoint.</remarks>
        public VimService()
        {
        }

        [SoapDocumentMethod("urn:vim25/4.1", RequestNamespace = "urn:vim25", ResponseNamespace = "urn:vim25", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("returnval")]
        public ServiceContent RetrieveServiceContent(ManagedObjectReference _this)
        {
            return (ServiceContent)Invoke("RetrieveServiceContent", new object[] { _this })[0];
        }

        [SoapDocumentMethod("urn:vim25/4.1", RequestNamespace = "urn:vim25", ResponseNamespace = "urn:vim25", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("returnval")]
        public UserSession Login(ManagedObjectReference _this, string userName, string password, string locale)
        {
            return (UserSession)Invoke("Login", new object[] { _this, userName, password, locale })[0];
        }

        [SoapDocumentMethod("urn:vim25/4.1", RequestNamespace = "urn:vim25", ResponseNamespace = "urn:vim25", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void Logout(ManagedObjectReference _this)
        {
            Invoke("Logout", new object[] { _this });
        }
    }
}
