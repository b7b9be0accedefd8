namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// The priority enumeration used to sort jobs.
    /// </summary>
    public enum JobPriority
    {
        /// <summary>
        /// The high
        /// </summary>
        High = 0,
        /// <summary>
        /// The normal
        /// </summary>
        Normal = 1,
        /// <summary>
        /// The none
        /// </summary>
        None = 2
    }
}
