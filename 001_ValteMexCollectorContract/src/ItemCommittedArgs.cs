using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;

namespace ValteMex.Collector.Contract
{

	/// <summary>
	/// Contains the poll results and additional information that describes the polling that was finished.
	/// This class supports deep cloning of poll results when multiple subscribers are subscribed to the Committed event.
	/// Without deep cloning it would be possible for one subscriber to modify poll results that another subscriber will receive.
	/// </summary>
	public class ItemCommittedArgs : EventArgs
	{
		/// <summary>
		/// The caller's bags; only read, never handed to subscribers.
		/// </summary>
		private readonly IList<PropertyBag> _Bags;
		private readonly List<PropertyBag> _requestedBags;
		private readonly HashSet<string> _completePropertyNames = new HashSet<string>();
		private readonly HashSet<string> _alreadyCloned = new HashSet<string>();


		public ItemCommittedArgs(string pollingPlanID, IList<PropertyBag> bags)
		{
			if (string.IsNullOrWhiteSpace(pollingPlanID)) throw new ArgumentNullException("pollingPlanID");
			if (bags == null) throw new ArgumentNullException("bags");

			PollingPlanID = pollingPlanID;
			_Bags = bags;
			// Per bag, a shallow shell holding only the plan and description IDs; property values
			// are added lazily by Bags.
			_requestedBags = new List<PropertyBag>(_Bags.Count);

			foreach (var propertyBag in _Bags)
			{
				_completePropertyNames.UnionWith(propertyBag.Keys);

				var clonedBag = new PropertyBag();
				if (propertyBag.ContainsKey("PollingPlanID"))
				{
					clonedBag["PollingPlanID"] = propertyBag.GetValue<string>("PollingPlanID");
				}
				else
				{
					// Bags without their own plan ID get the event's plan ID.
					clonedBag["PollingPlanID"] = pollingPlanID;
				}

                if (propertyBag.ContainsKey("DescriptionID"))
                {
                    clonedBag["DescriptionID"] = propertyBag.GetValue<string>("DescriptionID");
                }

				_requestedBags.Add(clonedBag);
			}
		}

		/// <summary>
		/// PollingPlanID of the poll that was finished.
		/// </summary>
		public string PollingPlanID { get; private set; }

		/// <summary>
		/// Returns a cloned list of poll results with only the properties specified in the fnPropertyName expression.
		/// This method creates a deep clone each time all poll results when it is called with a new set of property names (the are clone per property).
		/// It is recommended to call this method only the the property list of interest in the subscriber and use that method to get the actual
		/// results after the event was raised.
		/// For performance reasons the property bags will not be deep cloned at all if another subscriber requests the same set of properties.
		/// Lazy deep cloning of property bags will occur after a subscriber calls this method with a new set of properties.
		/// Lazy loading per property ensures that there is no performance impact when it is called multiple times with different property sets.
		/// </summary>
		/// <param name="fnPropertyNames">Expression that returns the property names of interest.</param>
		/// <returns>Returns a cloned list of poll results with only the properties specified in the fnPropertyName expression.</returns>
		public IList<PropertyBag> Bags(Func<IEnumerable<string>> fnPropertyNames = null)
		{
			// The lock serialises concurrent subscribers so a property is cloned and marked only
			// once.
			lock (_requestedBags)
			{
				IEnumerable<string> propertyNames;
				if (fnPropertyNames != null)
					propertyNames = fnPropertyNames().Distinct();
				else
					propertyNames = _completePropertyNames;

				// Only properties not yet cloned are copied; repeated names cost nothing.
				foreach (var propertyName in propertyNames.Except(_alreadyCloned))
				{
					for (int i = 0; i < _requestedBags.Count; i++)
					{
						var newBag = _requestedBags[i];
						object originalValue = null;
						// Null or missing values are stored as null without serialization, so
						// every requested bag gets the key.
						if (_Bags[i].TryGetValue(propertyName, out originalValue) && originalValue != null)
						{
							using (var memoryStream = new MemoryStream())
							{
								var formatter = new BinaryFormatter();
								// BinaryFormatter deep copy requires each value to be
								// serializable; otherwise this throws.
								formatter.Serialize(memoryStream, originalValue);
								memoryStream.Position = 0;
								originalValue = formatter.Deserialize(memoryStream);
							}
						}
						
						newBag[propertyName] = originalValue;
					}
					_alreadyCloned.Add(propertyName);
				}
				// Each call gets its own list and bags, holding every property cloned so far, not
				// just the ones asked for; the cloned values are shared.
				return _requestedBags.Select(b => new PropertyBag(b)).ToList();
			}
		}
	}
}
