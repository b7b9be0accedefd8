using System;
using System.Collections.Generic;
using ValteMex.Orion.Discovery.Contract.Enums;

namespace ValteMex.Orion.Discovery.Contract
{
	/// <summary>
	/// What an activity reports about one endpoint.
	/// </summary>
	[Serializable]
	public class ActivityResultBase
	{
		public Type ActivityType { get; set; }

		public string Message { get; set; }

		public DiscoveryOutcome Outcome { get; set; }

		public override string ToString()
		{
			return (ActivityType == null ? "" : ActivityType.Name + ": ") + Outcome + (string.IsNullOrEmpty(Message) ? "" : " - " + Message);
		}
	}

	/// <summary>
	/// A detection activity a discovery plug-in hands to the engine; the engine runs it on every
	/// endpoint of the scope.
	/// </summary>
	public abstract class Activity
	{
		/// <summary>
		/// The engine's entry: runs the activity on one endpoint.
		/// </summary>
		public void Run(ActivityContext activityContext, DiscoveredEndpoint endpoint)
		{
			Execute(activityContext, endpoint);
		}

		protected abstract void Execute(ActivityContext activityContext, DiscoveredEndpoint endpoint);

		protected ActivityResultBase GetBasicResult(DiscoveryOutcome outcome)
		{
			return GetBasicResult(outcome, null);
		}

		protected ActivityResultBase GetBasicResult(DiscoveryOutcome outcome, string message)
		{
			return new ActivityResultBase { ActivityType = GetType(), Outcome = outcome, Message = message };
		}
	}

	/// <summary>
	/// What the engine hands an activity: the plug-ins' job descriptions, the run's flags, and the
	/// list that takes the endpoints an activity adds to the scope.
	/// </summary>
	public class ActivityContext
	{
		public ActivityContext(DiscoveryConfigurationManager configurationManager, DiscoveryFlags discoveryFlags)
		{
			ConfigurationManager = configurationManager;
			DiscoveryFlags = discoveryFlags;
			NewEndPoints = new NewEndpointList();
		}

		public DiscoveryConfigurationManager ConfigurationManager { get; private set; }

		public DiscoveryFlags DiscoveryFlags { get; private set; }

		public NewEndpointList NewEndPoints { get; private set; }
	}

	/// <summary>
	/// The job descriptions of the plug-ins taking part in a discovery job.
	/// </summary>
	public class DiscoveryConfigurationManager
	{
		private readonly List<object> jobDescriptions;

		public DiscoveryConfigurationManager(IEnumerable<object> jobDescriptions)
		{
			this.jobDescriptions = new List<object>(jobDescriptions);
		}

		/// <summary>
		/// The first job description of type <typeparamref name="T"/>, or null.
		/// </summary>
		public T GetJobDescription<T>() where T : class
		{
			foreach (object description in jobDescriptions)
			{
				T found = description as T;
				if (found != null)
					return found;
			}
			return null;
		}
	}

	/// <summary>
	/// Switches of one discovery job.
	/// </summary>
	[Serializable]
	public class DiscoveryFlags
	{
		/// <summary>
		/// The job discovers one node only (adding a node by hand), without following what it finds.
		/// </summary>
		public bool IsOneShotDiscoveryJob { get; set; }

		/// <summary>
		/// Activities must not add endpoints beyond the addresses the job was given.
		/// </summary>
		public bool DisableScopeExtension { get; set; }
	}

	/// <summary>
	/// The endpoints activities add to the scope during a pass; the engine takes them into the next pass.
	/// </summary>
	public class NewEndpointList : List<DiscoveredEndpoint>
	{
		public void AddNewEndpoint(DiscoveredEndpoint endpoint)
		{
			Add(endpoint);
		}
	}

	/// <summary>
	/// The endpoints of a finished discovery run.
	/// </summary>
	public class DiscoveryRun
	{
		public DiscoveryRun(IEnumerable<DiscoveredEndpoint> endpoints)
		{
			Endpoints = new List<DiscoveredEndpoint>(endpoints);
		}

		public IEnumerable<DiscoveredEndpoint> Endpoints { get; private set; }
	}

	/// <summary>
	/// The discovery job a run belongs to.
	/// </summary>
	public class DiscoveryJobContext
	{
		public int? ProfileId { get; set; }
	}
}

namespace ValteMex.Orion.Discovery.Contract.Inventory
{
	/// <summary>
	/// An inventory activity: runs after detection on the endpoints it accepts.
	/// </summary>
	public abstract class InventoryStep : Activity
	{
		public virtual bool ShouldExecute(DiscoveredEndpoint endpoint)
		{
			return true;
		}

		protected virtual DiscoveredElement GetTargetElement(DiscoveredEndpoint endpoint)
		{
			return endpoint;
		}
	}
}

namespace ValteMex.Orion.Discovery.Contract.PostProcessing
{
	/// <summary>
	/// A task a plug-in has the engine run once the discovery passes are over.
	/// </summary>
	public abstract class PostProcessingTask
	{
	}
}
