namespace ValteMex.Collector.Contract.PollingTags
{
    /// <summary>
    /// Possible polling tags.
    /// </summary>
    public enum PollingTag
    {
        /// <summary>
        /// The only tag; the value 0 is FreeIcmp itself.
        /// </summary>
        FreeIcmp
    }
}
