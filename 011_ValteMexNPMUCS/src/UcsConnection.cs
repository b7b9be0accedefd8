using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    /// <summary>
    /// A session with one manager's XML API: Open logs in with aaaLogin and keeps the session cookie,
    /// Send adds the cookie to each request and posts it to /nuova, Dispose logs out. An error reply
    /// (errorCode attribute on the answer) is thrown as UCSInvalidMessageException with the reply text.
    /// </summary>
    public class UcsConnection : IUcsConnection
    {
        private const string ApiPath = "/nuova";

        private readonly string _address;
        private readonly string _login;
        private readonly string _password;
        private readonly bool _useSsl;
        private string _cookie;

        /// <param name="address">"ip:port" of the manager, as UcsSystem.CreateFullIP gives it.</param>
        public UcsConnection(string address, string login, string password, bool useSsl)
        {
            _address = address;
            _login = login;
            _password = password;
            _useSsl = useSsl;
        }

        private Uri Uri
        {
            get { return new Uri(string.Format("{0}://{1}{2}", _useSsl ? "https" : "http", _address, ApiPath)); }
        }

        public void Open()
        {
            var login = new XElement("aaaLogin",
                new XAttribute("inName", _login),
                new XAttribute("inPassword", _password));
            var response = Post(login);
            _cookie = (string)response.Attribute("outCookie");
        }

        public bool Connected()
        {
            return !string.IsNullOrEmpty(_cookie);
        }

        public XElement Send(XElement msg)
        {
            var request = new XElement(msg);
            request.SetAttributeValue("cookie", _cookie);
            return Post(request);
        }

        public UCSConnectionStatusEnum TryConnect()
        {
            try
            {
                Open();
                return UCSConnectionStatusEnum.LoggedSucessfully;
            }
            catch (UCSInvalidMessageException)
            {
                return UCSConnectionStatusEnum.LoginFailed;
            }
            catch (WebException)
            {
                return UCSConnectionStatusEnum.UnableToConnect;
            }
        }

        public void Dispose()
        {
            if (!Connected())
            {
                return;
            }

            try
            {
                Post(new XElement("aaaLogout", new XAttribute("inCookie", _cookie)));
            }
            catch (Exception)
            {
                // A session that cannot be closed expires on the manager by itself.
            }
            _cookie = null;
        }

        private XElement Post(XElement msg)
        {
            var request = (HttpWebRequest)WebRequest.Create(Uri);
            request.Method = "POST";
            request.ContentType = "text/xml";
            // One connection per request: a pooled connection the manager has closed meanwhile would fail
            // the next request.
            request.KeepAlive = false;
            if (_useSsl)
            {
                // Managers answer with their own self-signed certificate.
                request.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
            }

            byte[] body = Encoding.UTF8.GetBytes(msg.ToString(SaveOptions.DisableFormatting));
            request.ContentLength = body.Length;
            using (var stream = request.GetRequestStream())
            {
                stream.Write(body, 0, body.Length);
            }

            string text;
            using (var response = (HttpWebResponse)request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                text = reader.ReadToEnd();
            }

            XElement result = XElement.Parse(text);
            if (result.Attribute("errorCode") != null)
            {
                throw new UCSInvalidMessageException((string)result.Attribute("errorDescr"), text);
            }
            return result;
        }
    }
}
