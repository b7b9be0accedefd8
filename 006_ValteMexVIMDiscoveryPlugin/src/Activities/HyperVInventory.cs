/*
 * Inventory step for a live endpoint that carries a DiscoveredHyperVFeature. Execute records a
 * success result. Unless the job is one-shot, it then asks an IInventory implementation for guest
 * IP addresses, using the endpoint's DiscoveredWmiContext, and queues each address as a new
 * endpoint. ShouldExecute gates Execute: an endpoint that isn't alive gets a Failure result and is
 * skipped. The inventory backend is created lazily through DoInventoryInstance and can be replaced
 * by assigning a non-null instance before Execute runs.
 */
using System;
using System.Linq;
using System.Net;

using ValteMex.Logging;

using ValteMex.Orion.Discovery.Contract;
using ValteMex.Orion.Discovery.Contract.Enums;
using ValteMex.Orion.Discovery.Contract.Inventory;
using ValteMex.Orion.Discovery.Contract.Protocols;
using ValteMex.Orion.Pollers.Framework;

using ValteMex.VIM.DiscoveryPlugin.Model;
using ValteMex.VIM.Pollers.HyperV.WMI;

namespace ValteMex.VIM.DiscoveryPlugin.Activities
{
	public class HyperVInventory : InventoryStep
	{
		// Re-usable logger instance.
		private static Log log = new Log();
		/// <summary>
		/// Backing field for DoInventoryInstance; it stays null until the property is first read or
		/// assigned.
		/// </summary>
		private IInventory doInventoryInstance;

		internal IInventory DoInventoryInstance
		{
			get
			{

				if (doInventoryInstance != null)
				{
					return doInventoryInstance;
				}

				// Lazy default: the first read creates a HyperVPollerGeneric and caches it, so
				// every later read returns that same instance.
				return doInventoryInstance = new HyperVPollerGeneric();
			}

			set
			{
				// Null is rejected, so the lazy default in the getter is used only when nothing
				// was ever assigned.
				if (value == null) throw new ArgumentNullException("value");
				doInventoryInstance = value;
			}
		}

		/// <summary>
		/// Check if Inventory should run on endpoint
		/// </summary>
		public override bool ShouldExecute(DiscoveredEndpoint endpoint)
		{
			var feature = endpoint.GetFirstFeatureOfType<DiscoveredHyperVFeature>();

			log.DebugFormat("Hyper-V inventory phase - should execute on {0}.", endpoint.ToText());

			// Check if endpoint is alive
			if (endpoint.IsAlive == false)
			{
				endpoint.AddActivityResult(new ActivityResultBase()
				{
					ActivityType = this.GetType(),
					Message = "Hyper-V inventory - endpoint not alive.",
					Outcome = DiscoveryOutcome.Failure,
				});

				// A dead endpoint is refused whether or not it has the feature.
				return false;
			}

			// A live endpoint runs only when it carries the feature.
			return feature != null;
		}

		protected override void Execute(ActivityContext activityContext, DiscoveredEndpoint endpoint)
		{
			log.DebugFormat("Hyper-V inventory phase start on {0}.", endpoint.IPAddress);

			// The GlobalSettings, Settings and Credentials of this context feed the DoInventory
			// call below.
			var discoveredWmiContext = endpoint.GetFirstProtocolOfType<DiscoveredWmiContext>();

			// Success is recorded before the one-shot check, so this result appears even when no
			// inventory is taken.
			endpoint.AddActivityResult(new ActivityResultBase()
			{
				ActivityType = GetType(),
				Message = "Hyper-V inventory - Hyper-V feature found.",
				Outcome = DiscoveryOutcome.Success,
			});

			// Virtual machines are not inventoried for one-shot discovery jobs.
			if (activityContext.DiscoveryFlags.IsOneShotDiscoveryJob)
			{
				return;
			}

			var inventorySettings = new VIM.Pollers.HyperV.Settings.HyperVInventorySettings();
			
			// The result is cast with "as", so any other result type becomes null and takes the
			// no-machines branch.
			var result = DoInventoryInstance.DoInventory(discoveredWmiContext.GlobalSettings, discoveredWmiContext.Settings, inventorySettings, discoveredWmiContext.Credentials) 
				as VIM.Pollers.HyperV.Results.HyperVInventoryResult;

			if (result != null && result.IpAdresses.Any())
			{
				foreach (string newNode in result.IpAdresses)
				{
					// IPAddress.Parse throws FormatException on a string that is not an address.
					// Each new endpoint inherits this endpoint's remaining HopLeftCount.
					activityContext.NewEndPoints.AddNewEndpoint(VimInventory.CreateEndpointFromIpAddress(IPAddress.Parse(newNode), endpoint.HopLeftCount));
				}

				endpoint.AddActivityResult(new ActivityResultBase()
				{
					ActivityType = GetType(),
					Message = string.Format("Hyper-V inventory - {0} new endpoints added.", result.IpAdresses.Count()),
					Outcome = DiscoveryOutcome.Success,
				});
			}
			else
			{
				log.Debug("Hyper-V inventory - no virtual machines discovered.");
			}

			log.DebugFormat("Hyper-V inventory phase end on {0}.", endpoint.IPAddress);
		}

		protected override DiscoveredElement GetTargetElement(DiscoveredEndpoint endpoint)
		{
			return endpoint;
		}
	}
}
