/*
 * Marks whether a VMware service connection is currently connected or disconnected.
 */
namespace ValteMex.VIM.VMware.Util
{
    public enum ConnectionState
    {
        Connected = 0,
        Disconnected = 1
    }
}
