/*
 * Implements the connection over VimApi's VimService. Each connect builds a fresh VimService with
 * its own cookie container, fetches the ServiceContent for the ServiceInstance reference, and
 * keeps it so Root, PropCol and PerfManager can be read from it. Callers either use the
 * four-argument Connect, which logs in at once, or the two-argument Connect followed by Login.
 * Disconnect logs out, disposes the service and clears the stored content, after which the
 * reference properties return null.
 */
using System;
using System.Net;
using ValteMex.VIM.Common.Models;
using ValteMex.Logging;
using VimApi;
using AboutInfo = ValteMex.VIM.Common.Models.AboutInfo;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    public class VMwareVim2Connection : VMwareConnectionBase<ManagedObjectReference, VimApi.VimService>
    {
        private static readonly Log log = new Log();
        private ServiceContent vimServiceContent;
        private UserSession userSession;

        public override ManagedObjectReference Root
        {
            get { return vimServiceContent == null ? null : vimServiceContent.rootFolder; }
        }

        public override ManagedObjectReference PropCol
        {
            get { return vimServiceContent == null ? null : vimServiceContent.propertyCollector; }
        }

        public override ManagedObjectReference PerfManager
        {
            get { return vimServiceContent == null ? null : vimServiceContent.perfManager; }
        }

        public ServiceContent ServiceContent
        {
            get { return vimServiceContent; }
        }

        /// <summary>
        /// Unlike the other constructor, this sets no State, no ServiceRef and no certificate
        /// policy.
        /// </summary>
        public VMwareVim2Connection()
        {
        }

        /// <summary>
        /// svcRefVal becomes the Value of the ServiceInstance reference that every Connect passes
        /// to RetrieveServiceContent.
        /// </summary>
        public VMwareVim2Connection(string svcRefVal)
        {
            State = ConnectionState.Disconnected;
            InitializeCertificatePolicy();
            ServiceRef = new ManagedObjectReference
            {
                type = "ServiceInstance",
                Value = svcRefVal
            };
        }

        public override CookieCollection GetCookieCollection()
        {
            // Needs a prior Connect, because Service is null before then and again after
            // Disconnect.
            return Service.CookieContainer.GetCookies(new Uri(Service.Url));
        }

        public override void Connect(int timeout, string url, string username, string password)
        {
            // Any existing connection is logged out and disposed first, so a second Connect
            // replaces the previous service.
            if (Service != null)
                Disconnect();
            Service = new VimService
            {
                Url = url,
                Timeout = timeout,
                CookieContainer = new CookieContainer()
            };
            vimServiceContent = Service.RetrieveServiceContent(ServiceRef);

            // With no session manager no login is attempted, yet State is still set to Connected
            // below.
            if (vimServiceContent.sessionManager != null)
            {
                Service.Login(vimServiceContent.sessionManager, username, password, null);
            }
            State = ConnectionState.Connected;
        }

        /// <summary>
        /// Leaves State unchanged, so Login must follow to mark the connection Connected.
        /// </summary>
        public override void Connect(int timeout, string url)
        {
            if (Service != null)
                Disconnect();
            Service = new VimService
            {
                Url = url,
                Timeout = timeout,
                CookieContainer = new CookieContainer()
            };
            vimServiceContent = Service.RetrieveServiceContent(ServiceRef);
        }

        public override void Login(string login, string password)
        {
            // Requires the two-argument Connect first, since Service and vimServiceContent are
            // null otherwise; the returned session is kept in userSession.
            userSession = Service.Login(vimServiceContent.sessionManager, login, password, null);
            State = ConnectionState.Connected;
        }

        public override void Logout()
        {
            // Ends the session but keeps Service, the content and State; Disconnect does the full
            // teardown.
            Service.Logout(vimServiceContent.sessionManager);
        }

        public override void Disconnect()
        {
            if (Service != null)
            {
                try
                {
                    if (vimServiceContent != null)
                    {
                        Service.Logout(vimServiceContent.sessionManager);
                    }
                }
                catch (Exception ex)
                {
                    // A failed logout is only logged, so the finally block still disposes the
                    // service and resets State.
                    log.Warn("Unable to logout VMware connection", ex);
                }
                finally
                {
                    Service.Dispose();
                    Service = null;
                    vimServiceContent = null;
                    State = ConnectionState.Disconnected;
                }
            }
        }

        public override AboutInfo ParseServiceContent()
        {
            var aboutInfo = new AboutInfo();
            // Before Connect or after Disconnect, an empty AboutInfo is returned instead of
            // throwing.
            if (vimServiceContent == null)
                return aboutInfo;
            aboutInfo.FullName = vimServiceContent.about.fullName;
            aboutInfo.ProductName = vimServiceContent.about.name;
            aboutInfo.ProductVersion = vimServiceContent.about.version;
            aboutInfo.InfrastuctureType = GetInfrastructureType(vimServiceContent.about.apiType);
            return aboutInfo;
        }
    }
}
