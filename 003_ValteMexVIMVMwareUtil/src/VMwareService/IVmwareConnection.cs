using System.Net;
using ValteMex.VIM.Common.Models;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    /// <summary>
    /// A connection to a VMware SDK endpoint, whichever API version its proxy speaks.
    /// </summary>
    public interface IVmwareConnection
    {
        ConnectionState State { get; }

        void Connect(int timeout, string url, string username, string password);

        void Connect(int timeout, string url);

        void Login(string login, string password);

        void Logout();

        void Disconnect();

        AboutInfo ParseServiceContent();

        CookieCollection GetCookieCollection();
    }
}
