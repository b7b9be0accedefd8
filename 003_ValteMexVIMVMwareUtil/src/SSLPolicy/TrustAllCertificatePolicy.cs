using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace ValteMex.VIM.VMware.Util.SSLPolicy
{
    public class TrustAllCertificatePolicy : System.Net.ICertificatePolicy
    {
        public TrustAllCertificatePolicy()
        {}
        
        public bool CheckValidationResult(
             ServicePoint sp, X509Certificate cert, WebRequest req, int problem)
        {
            // Accepts the certificate only when the platform found no problem with it
            return problem == 0;

        }
    }
}
