/*
 * Lists licensing states; None is first, so it is the default value.
 */
namespace ValteMex.Collector.Contract.PollingTags
{
    public enum LicensingStatus
    {
        None,
        Unlicensed,
        Licensed,
        FreeIcmp,
    }
}
