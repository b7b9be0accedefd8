// Stand-in for a VMware vCenter Server or ESX host's web services (the /sdk endpoint), answered
// from an inventory file: the API versions document, the WSDL probe, and the SOAP calls
// RetrieveServiceContent, Login and Logout. Listens on 127.0.0.1 only, over plain http.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace ValteMex.Stubs.VCenter
{
    /// <summary>
    /// A SOAP fault the server answers with HTTP 500; Fault is the name of the vim25 fault type.
    /// </summary>
    public class SoapFaultException : Exception
    {
        public string Fault { get; private set; }

        public SoapFaultException(string fault, string message) : base(message)
        {
            Fault = fault;
        }
    }

    public partial class VCenterServer : IDisposable
    {
        public static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        public static readonly XNamespace Vim = "urn:vim25";
        public static readonly XNamespace Xsi = "http://www.w3.org/2001/XMLSchema-instance";
        public const string SessionCookie = "vmware_soap_session";

        private readonly HttpListener listener = new HttpListener();
        /// <summary>
        /// Sessions never expire here and end only by Logout, whereas vCenter and ESX sessions also
        /// time out when idle.
        /// </summary>
        private readonly Dictionary<string, string> sessions = new Dictionary<string, string>();
        private Thread thread;

        /// <summary>
        /// The inventory file's root element: about, serviceContent, namespace and user elements.
        /// </summary>
        public XElement Inventory { get; private set; }

        public int Port { get; private set; }

        /// <summary>
        /// The SOAP operations by request element name. Each gets the request element and the
        /// HTTP exchange and returns the content of its returnval element, or null for none.
        /// </summary>
        public Dictionary<string, Func<XElement, HttpListenerContext, object>> Handlers { get; private set; }

        public VCenterServer(string inventoryFile, int port)
        {
            Inventory = XElement.Load(inventoryFile);
            Port = port;
            Handlers = new Dictionary<string, Func<XElement, HttpListenerContext, object>>
            {
                { "RetrieveServiceContent", RetrieveServiceContent },
                { "Login", Login },
                { "Logout", Logout }
            };
            AddPropertyReads();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
        }

        public void Start()
        {
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true, Name = "VCenter stand-in" };
            thread.Start();
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Answer(context));
            }
        }

        private void Answer(HttpListenerContext context)
        {
            try
            {
                string path = context.Request.Url.AbsolutePath.TrimEnd('/');
                if (context.Request.HttpMethod == "GET" && path == "/sdk/vimServiceVersions.xml" && Namespaces().Any())
                    Write(context, 200, VersionsDocument());
                else if (context.Request.HttpMethod == "GET" && path == "/sdk/vimService" && context.Request.Url.Query == "?wsdl")
                    Write(context, 200, Wsdl());
                else if (context.Request.HttpMethod == "POST" && path == "/sdk")
                    AnswerSoap(context);
                else
                    Write(context, 404, new XElement("error", "Not found"));
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("vcenter: " + ex);
                try { context.Response.Abort(); } catch (Exception) { }
            }
        }

        private IEnumerable<XElement> Namespaces()
        {
            return Inventory.Elements("namespace");
        }

        private XElement VersionsDocument()
        {
            return new XElement("namespaces", new XAttribute("version", "1.0"),
                Namespaces().Select(n => new XElement("namespace",
                    new XElement("name", (string)n.Attribute("name")),
                    new XElement("version", (string)n.Attribute("version")))));
        }

        /// <summary>
        /// The WSDL of the service, importing the binding of the server's API namespace.
        /// </summary>
        private XElement Wsdl()
        {
            XNamespace wsdl = "http://schemas.xmlsoap.org/wsdl/";
            string ns = (string)Inventory.Attribute("apiNamespace") ?? (string)Namespaces().First().Attribute("name");
            // This stub returns only this import, and it answers /sdk/vim.wsdl, the file the
            // import points to, with 404, while a real server serves the full WSDL files.
            return new XElement(wsdl + "definitions", new XAttribute("targetNamespace", ns + "Service"),
                new XElement(wsdl + "import", new XAttribute("namespace", ns), new XAttribute("location", "vim.wsdl")));
        }

        private void AnswerSoap(HttpListenerContext context)
        {
            XElement request;
            try
            {
                request = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
            }
            catch (Exception ex)
            {
                WriteFault(context, new SoapFaultException("InvalidRequest", ex.Message));
                return;
            }
            Func<XElement, HttpListenerContext, object> handler;
            if (!Handlers.TryGetValue(request.Name.LocalName, out handler))
            {
                WriteFault(context, new SoapFaultException("NotImplemented", request.Name.LocalName + " is not implemented"));
                return;
            }
            try
            {
                object result = handler(request, context);
                var response = new XElement(Vim + (request.Name.LocalName + "Response"));
                if (result is IEnumerable<XElement> && ((IEnumerable<XElement>)result).All(e => e.Name == Vim + "returnval"))
                    response.Add(result);
                else if (result != null)
                    response.Add(new XElement(Vim + "returnval", result));
                Write(context, 200, Envelope(response));
            }
            catch (SoapFaultException fault)
            {
                WriteFault(context, fault);
            }
        }

        private static XElement Envelope(XElement body)
        {
            return new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", Soap),
                new XAttribute(XNamespace.Xmlns + "xsi", Xsi), new XElement(Soap + "Body", body));
        }

        private static void WriteFault(HttpListenerContext context, SoapFaultException fault)
        {
            Write(context, 500, Envelope(new XElement(Soap + "Fault",
                new XElement("faultcode", "ServerFaultCode"),
                new XElement("faultstring", fault.Message),
                new XElement("detail", new XElement(Vim + (fault.Fault + "Fault"), new XAttribute(Xsi + "type", fault.Fault))))));
        }

        private static void Write(HttpListenerContext context, int status, XElement document)
        {
            byte[] body = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" + document.ToString(SaveOptions.DisableFormatting));
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>
        /// A managed object reference element of the given name: &lt;name type="…"&gt;id&lt;/name&gt;.
        /// </summary>
        public static XElement MoRef(string name, string type, string value)
        {
            return new XElement(Vim + name, new XAttribute("type", type), value);
        }

        /// <summary>
        /// Throws NotAuthenticated unless the request carries the cookie of a live session; gives its user.
        /// </summary>
        public string RequireSession(HttpListenerContext context)
        {
            Cookie cookie = context.Request.Cookies[SessionCookie];
            string user;
            lock (sessions)
            {
                if (cookie != null && sessions.TryGetValue(cookie.Value, out user))
                    return user;
            }
            throw new SoapFaultException("NotAuthenticated", "The session is not authenticated.");
        }

        private string ServiceObject(string name)
        {
            return (string)Inventory.Element("serviceContent").Attribute(name);
        }

        private void CheckThis(XElement request, string type)
        {
            XElement self = request.Element(Vim + "_this");
            if (self == null || (string)self.Attribute("type") != type || self.Value != ServiceObject(type == "ServiceInstance" ? "serviceInstance" : "sessionManager"))
                throw new SoapFaultException("ManagedObjectNotFound", "The object has already been deleted or has not been completely created");
        }

        private object RetrieveServiceContent(XElement request, HttpListenerContext context)
        {
            CheckThis(request, "ServiceInstance");
            XElement about = Inventory.Element("about");
            // Only five members of ServiceContent are filled, while a real server also returns
            // others such as setting, userDirectory, authorizationManager and searchIndex.
            return new object[]
            {
                MoRef("rootFolder", "Folder", ServiceObject("rootFolder")),
                MoRef("propertyCollector", "PropertyCollector", ServiceObject("propertyCollector")),
                new XElement(Vim + "about", new[] { "name", "fullName", "vendor", "version", "build", "osType", "apiType", "apiVersion" }
                    .Where(a => about.Attribute(a) != null)
                    .Select(a => new XElement(Vim + a, (string)about.Attribute(a)))),
                MoRef("sessionManager", "SessionManager", ServiceObject("sessionManager")),
                MoRef("perfManager", "PerformanceManager", ServiceObject("perfManager"))
            };
        }

        private object Login(XElement request, HttpListenerContext context)
        {
            CheckThis(request, "SessionManager");
            string userName = (string)request.Element(Vim + "userName");
            string password = (string)request.Element(Vim + "password");
            if (!Inventory.Elements("user").Any(u => (string)u.Attribute("name") == userName && (string)u.Attribute("password") == password))
                throw new SoapFaultException("InvalidLogin", "Cannot complete login due to an incorrect user name or password.");

            string key = Guid.NewGuid().ToString();
            lock (sessions)
                sessions[key] = userName;
            // Not Secure: the stand-in speaks plain http and the client must send the cookie back.
            context.Response.AppendHeader("Set-Cookie", string.Format("{0}={1}; Path=/; HttpOnly", SessionCookie, key));
            // The UserSession here has only key, userName and loginTime, while a real server also
            // sends fullName, lastActiveTime, locale and messageLocale.
            return new object[]
            {
                new XElement(Vim + "key", key),
                new XElement(Vim + "userName", userName),
                new XElement(Vim + "loginTime", DateTime.UtcNow.ToString("o"))
            };
        }

        private object Logout(XElement request, HttpListenerContext context)
        {
            CheckThis(request, "SessionManager");
            RequireSession(context);
            lock (sessions)
                sessions.Remove(context.Request.Cookies[SessionCookie].Value);
            return null;
        }
    }
}
