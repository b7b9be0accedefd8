/*
 * Lists why an entity sync ran; Processing is 0, the default value.
 */
namespace ValteMex.Collector.Contract
{
    public enum SyncReason
    {
        Processing,
        Database,
        Periodical,
    }
}
