/*
 * Plain data record holding an IP address string, a DN and a node id that may be absent.
 */
namespace ValteMex.NPM.UCS
{
    public class UCSExternalIP
    {
        public string IPAddress;
        public int? NodeID;
        public string DN;
    }
}
