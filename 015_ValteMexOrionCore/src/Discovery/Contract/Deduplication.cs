using System.Collections.Generic;
using ValteMex.Orion.Discovery.Contract.Deduplication;

namespace ValteMex.Orion.Discovery.Contract.Deduplication
{
	/// <summary>
	/// A duplicate detector's answer: the endpoints are the same machine, are not, or it cannot tell.
	/// </summary>
	public class DuplicateTestResult
	{
		public static readonly DuplicateTestResult Unknown = new DuplicateTestResult(null, null);

		public static readonly DuplicateTestResult NotDuplicate = new DuplicateTestResult(false, null);

		private DuplicateTestResult(bool? isDuplicate, string message)
		{
			IsDuplicate = isDuplicate;
			Message = message;
		}

		/// <summary>
		/// Null when the detector cannot decide.
		/// </summary>
		public bool? IsDuplicate { get; private set; }

		public string Message { get; private set; }

		public static DuplicateTestResult FoundDuplicate(string message)
		{
			return new DuplicateTestResult(true, message);
		}
	}
}

namespace ValteMex.Orion.Discovery.Contract.Interfaces
{
	/// <summary>
	/// Tells whether the source endpoint is a duplicate of the target endpoint.
	/// </summary>
	public interface IDuplicateDetector
	{
		DuplicateTestResult IsDuplicate(DiscoveredEndpoint target, DiscoveredEndpoint source);

		int Priority { get; }
	}

	/// <summary>
	/// Carries what a duplicate source endpoint knows into the target endpoint that is kept.
	/// </summary>
	public interface IDuplicateMerge
	{
		void Migrate(DiscoveredEndpoint target, DiscoveredEndpoint source);

		int Priority { get; }
	}

	public interface IDuplicateDetectorProvider
	{
		IEnumerable<IDuplicateDetector> CreateDetectors();
	}

	public interface IDuplicateMergeProvider
	{
		IEnumerable<IDuplicateMerge> CreateMergeObjects();
	}

	/// <summary>
	/// A plug-in that keeps results per discovery profile.
	/// </summary>
	public interface IResultManagement
	{
		void DeleteResultsForProfile(int profileId);
	}

	/// <summary>
	/// A plug-in that turns an old discovery profile's settings into its configuration.
	/// </summary>
	public interface IDiscoveryMigration
	{
		/// <summary>
		/// The plug-in configuration for the profile, serialized.
		/// </summary>
		string GetDiscoveryConfiguration(int profileID);
	}
}
