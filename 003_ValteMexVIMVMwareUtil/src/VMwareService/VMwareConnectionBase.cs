/*
 * Abstract VMware connection base, generic over the reference type and the service type. Derived
 * classes supply the property collector, root folder and performance manager references, plus
 * connect, login, logout, disconnect and service-content parsing. Service, ServiceRef and State
 * have protected setters, so only derived classes change them. The base itself offers two helpers:
 * setting up certificate validation from an environment variable, and mapping an API type string
 * to an InfrastructureType.
 */
using System;
using System.Net;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.VMware.Util.SSLPolicy;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    public abstract class VMwareConnectionBase<TManagedObjectReference, TVimService> : IVmwareConnection
    {
        public delegate void ConnectStubDelegate();

        public abstract TManagedObjectReference PropCol { get; }
        public abstract TManagedObjectReference Root { get; }
        public abstract TManagedObjectReference PerfManager { get; }
        public TVimService Service { get; protected set; }
        public TManagedObjectReference ServiceRef { get; protected set; }
        public ConnectionState State { get; protected set; }

        public ConnectStubDelegate ConnectStub;

        public abstract CookieCollection GetCookieCollection();

        protected void InitializeCertificatePolicy()
        {
            // Only the exact strings "true" and "TRUE" select the first branch; "True", any other
            // value or an unset variable falls through to CertPolicy.
            var sslValue = Environment.GetEnvironmentVariable("VI_IGNORECERT");
            if ((sslValue == "true") || (sslValue == "TRUE"))
            {
                // The handler is added with += on the process-wide ServicePointManager, so another
                // accept-all callback is appended every time this runs.
                ServicePointManager.ServerCertificateValidationCallback += delegate { return true; };
            }
            else
            {
                ServicePointManager.CertificatePolicy = new CertPolicy();
            }
        }

        public abstract void Connect(int timeout, string url, string username, string password);

        public abstract void Connect(int timeout, string url);

        public abstract void Login(string login, string password);

        public abstract void Logout();

        public abstract AboutInfo ParseServiceContent();

        public abstract void Disconnect();

        /// <summary>
        /// "VirtualCenter" gives VCenter and "HostAgent" gives Esx; anything else, including null,
        /// falls to default and gives Unknown.
        /// </summary>
        protected InfrastructureType GetInfrastructureType(string apiType)
        {
            switch (apiType)
            {
                case "VirtualCenter":
                    return InfrastructureType.VCenter;
                case "HostAgent":
                    return InfrastructureType.Esx;
                default:
                    return InfrastructureType.Unknown;
            }
        }
    }
}
