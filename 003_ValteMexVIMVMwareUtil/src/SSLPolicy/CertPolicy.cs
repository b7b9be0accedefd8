using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace ValteMex.VIM.VMware.Util.SSLPolicy
{
    /// <summary>
    /// Accepts a server certificate only when the platform found no problem with it.
    /// </summary>
    public class CertPolicy : System.Net.ICertificatePolicy
    {
        public bool CheckValidationResult(
             ServicePoint sp, X509Certificate cert, WebRequest req, int problem)
        {
            return problem == 0;
        }
    }
}
