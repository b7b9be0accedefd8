namespace ValteMex.Orion.Discovery.Contract.Enums
{
	/// <summary>
	/// What an activity found on an endpoint.
	/// </summary>
	public enum DiscoveryOutcome
	{
		Success,
		Info,
		NotSupported,
		Failure,
		EvidenceNotFound,
		NotFound
	}
}
