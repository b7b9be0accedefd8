namespace ValteMex.Orion.Topology.Common.Enums.Merging
{
    /// <summary>
    /// How discovery results are saved
    /// </summary>
	public enum DiscoverySavingMode
	{
        /// <summary>
        /// In case of not defined value
        /// </summary>
		Undefined = 0,

        /// <summary>
        /// Results shall be saved automatically (merging / cleaning does not require approval)
        /// </summary>
		Automatically = 1,

        /// <summary>
        /// Manual approval for merge conflicts or cleaning
        /// </summary>
        Manually = 2,

        /// <summary>
        /// The fourth saving mode, stored as 3 in the job's integer field.
        /// </summary>
        NewMap = 3
	}
}
