/*
 * Pairs an interface ID with its connection count; plain data.
 */
namespace ValteMex.Orion.Topology.Common.Models
{
    public class InterfaceConnectionCount
    {
        public int InterfaceID { get; set; }
        public int ConnectionCount { get; set; }
    }
}
