using ValteMex.VIM.Common.Models;
using ValteMex.Logging;
using System;
using System.Net;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    /// <summary>
    /// Handles connection to the VIM API version vSphere 2.0 and higher (which uses Vim25 api)
    /// </summary>
    /// <remarks>
    /// Used objects are remapped to common user accepted types.
    /// </remarks>
    public class VMwareVim25Connection : VMwareConnectionBase<Vim25Api.ManagedObjectReference, Vim25Api.VimService>
    {
        private static readonly Log log = new Log();
        private Vim25Api.ServiceContent vimServiceContent;
        private Vim25Api.UserSession userSession;

        /// <summary>
        /// Root of VMware object tree
        /// </summary>
        /// <remarks>null when not connected</remarks>
        public override Vim25Api.ManagedObjectReference Root
        {
            // These accessors return null until RetrieveServiceContent has succeeded, and again
            // after Disconnect or DisposeContent.
            get { return vimServiceContent == null ? null : vimServiceContent.rootFolder; }
        }

        /// <summary>
        /// Root of VMware properties tree
        /// </summary>
        /// <remarks>null when not connected</remarks>
        public override Vim25Api.ManagedObjectReference PropCol
        {
            get { return vimServiceContent == null ? null : vimServiceContent.propertyCollector; }
        }

        /// <summary>
        /// Root of VMware performance counters
        /// </summary>
        /// <remarks>null when not connected</remarks>
        public override Vim25Api.ManagedObjectReference PerfManager
        {
            get { return vimServiceContent == null ? null : vimServiceContent.perfManager; }
        }

        /// <summary>
        /// Active Vim25Api.ServiceContent. May be null as it is available only when connected
        /// </summary>
        public Vim25Api.ServiceContent ServiceContent
        {
            get { return vimServiceContent; }
        }


        /// <summary>
        /// New instance of VMware Connection
        /// </summary>
        public VMwareVim25Connection()
            : base()
        {
        }

        /// <summary>
        /// New instance of VMware Connection (vSphere 2.0 supportive) with initialization of certificates. It also initialize providesd service reference value
        /// </summary>
        public VMwareVim25Connection(string svcRefVal)
        {
            // This constructor does not chain to base(). It sets the state and certificate policy
            // itself and builds the ServiceInstance reference every service call targets.
            this.State = ConnectionState.Disconnected;
            InitializeCertificatePolicy();
            this.ServiceRef = new Vim25Api.ManagedObjectReference() { type = "ServiceInstance", Value = svcRefVal };
        }

        public static VMwareVim25Connection CreateFrom(VMwareVim2Connection vim2connection, string svcRefVal)
        {
            VMwareVim25Connection conn = new VMwareVim25Connection(svcRefVal);
            // The state is copied rather than set to Connected, because the session belongs to the
            // Vim2 connection and is reused through its cookies.
            conn.State = vim2connection.State;

            conn.Service = new Vim25Api.VimService()
            {
                Url = vim2connection.Service.Url,
                Timeout = vim2connection.Service.Timeout,
                CookieContainer = new CookieContainer()
            };

            // The cookies are read for the Vim2 service URL. Only cookies that apply to that URI
            // are carried over to the new container.
            CookieCollection cookies = vim2connection.Service.CookieContainer.GetCookies(new Uri(vim2connection.Service.Url));
            foreach (Cookie cookie in cookies)
            {
                conn.Service.CookieContainer.Add(cookie);
            }

            conn.vimServiceContent = conn.Service.RetrieveServiceContent(conn.ServiceRef);
            return conn;
        }

        public static VMwareVim25Connection CreateFrom(string sdkUri, CookieCollection loginCookie, int timeout)
        {
            // The reference value is fixed to "ServiceInstance" here. Connected is set only after
            // RetrieveServiceContent succeeds, so a failure leaves the connection marked
            // Disconnected.
            VMwareVim25Connection conn = new VMwareVim25Connection("ServiceInstance");
            conn.State = ConnectionState.Disconnected;

            conn.Service = new Vim25Api.VimService
            {
                Url = sdkUri,
                Timeout = timeout,
                CookieContainer = new CookieContainer()
            };

            foreach (Cookie cookie in loginCookie)
            {
                conn.Service.CookieContainer.Add(cookie);
            }

            conn.vimServiceContent = conn.Service.RetrieveServiceContent(conn.ServiceRef);
            conn.State = ConnectionState.Connected;
            return conn;
        }

        /// <summary>
        /// Get active cookie credentials
        /// </summary>
        /// <returns>Service.CookieContainer.GetCookies()</returns>
        public override CookieCollection GetCookieCollection()
        {
            return Service.CookieContainer.GetCookies(new Uri(Service.Url));
        }


        /// <summary>
        /// Connects VMware service instance and login with credentials provided
        /// </summary>
        /// <param name="timeout">Timeout for connection</param>
        /// <param name="url">Url for service begin</param>
        /// <param name="username">VMware users's name</param>
        /// <param name="password">VMware users's password</param>
        public override void Connect(int timeout, string url, string username, string password)
        {
            // Reconnecting first logs out and disposes any existing service, so a session is not
            // left open on the old proxy.
            if (this.Service != null) this.Disconnect();

            this.Service = new Vim25Api.VimService()
            {
                Url = url,
                Timeout = timeout,
                CookieContainer = new CookieContainer()
            };

            this.vimServiceContent = this.Service.RetrieveServiceContent(this.ServiceRef);
            // Login is attempted only when the server exposes a session manager. Otherwise the
            // connection is marked Connected without authenticating.
            if (this.vimServiceContent.sessionManager != null)
            {
                this.Service.Login(this.vimServiceContent.sessionManager, username, password, null);
            }

            State = ConnectionState.Connected;
        }

        /// <summary>
        /// This opens the proxy and reads the service content only. State stays unchanged until
        /// Login, which must be called separately.
        /// </summary>
        public override void Connect(int timeout, string url)
        {
            if (this.Service != null) this.Disconnect();

            this.Service = new Vim25Api.VimService()
            {
                Url = url,
                Timeout = timeout,
                CookieContainer = new CookieContainer()
            };

            this.vimServiceContent = this.Service.RetrieveServiceContent(this.ServiceRef);
        }

        public override void Login(string login, string password)
        {
            // Login requires Connect to have run first. vimServiceContent is null before that.
            userSession = Service.Login(vimServiceContent.sessionManager, login, password, null);
            State = ConnectionState.Connected;
        }

        public override void Logout()
        {
            Service.Logout(vimServiceContent.sessionManager);
        }
    
        /// <summary>
        /// Logouts v VMware service (using Vim25Api business method Logout) and disconnects VMware service instance
        /// </summary>
        public override void Disconnect()
        {
            if (this.Service != null)
            {
                try
                {
                    // Logout is skipped when the content was never retrieved, yet the proxy is
                    // still disposed. Logout errors are only logged, so cleanup always completes.
                    if (vimServiceContent != null)
                        this.Service.Logout(this.vimServiceContent.sessionManager);
                }
                catch (Exception e)
                {
                    log.Warn("Unable to logout VMware connection", e);
                }
                finally
                {
                    this.Service.Dispose();
                    this.Service = null;
                    this.vimServiceContent = null;
                    State = ConnectionState.Disconnected;
                }
            }
        }

        public override AboutInfo ParseServiceContent()
        {
            AboutInfo ai = new AboutInfo();
            // When not connected, this returns an empty AboutInfo rather than null.
            if (vimServiceContent == null) return ai;

            ai.FullName = vimServiceContent.about.fullName;
            ai.ProductName = vimServiceContent.about.name;
            ai.ProductVersion = vimServiceContent.about.version;
            ai.InfrastuctureType = GetInfrastructureType( vimServiceContent.about.apiType );

            return ai;
        }

        /// <summary>
        /// Releases the proxy without calling Logout, so the server session stays valid. That fits
        /// connections whose cookies are shared with another connection.
        /// </summary>
        public void DisposeContent()
        {
            if (this.Service != null)
            {
                this.Service.Dispose();
                this.Service = null;
                this.vimServiceContent = null;
                State = ConnectionState.Disconnected;
            }
        }        
    }
}
