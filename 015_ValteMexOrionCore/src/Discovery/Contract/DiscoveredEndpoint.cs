using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ValteMex.Orion.Discovery.Contract.Features;
using ValteMex.Orion.Discovery.Contract.Protocols;

namespace ValteMex.Orion.Discovery.Contract
{
	/// <summary>
	/// One address the discovery engine works on, with the features and protocols the activities
	/// found on it and their results.
	/// </summary>
	[Serializable]
	public class DiscoveredEndpoint : DiscoveredElement
	{
		private int? nodeId;

		public DiscoveredEndpoint(string name)
		{
			Name = name;
			Features = new List<DiscoveredFeatureBase>();
			Protocols = new List<DiscoveredProtocolContextBase>();
			ActivityResults = new List<ActivityResultBase>();
		}

		public override string ElementName
		{
			get { return "Endpoint"; }
		}

		public string Name { get; private set; }

		public IPAddress IPAddress { get; set; }

		public int HopLeftCount { get; set; }

		/// <summary>
		/// Asks the engine to run the detection and inventory again on this endpoint in the next pass.
		/// </summary>
		public bool ForceNextIteration { get; set; }

		/// <summary>
		/// Null until the engine has checked whether the address answers.
		/// </summary>
		public bool? IsAlive { get; set; }

		public List<DiscoveredFeatureBase> Features { get; private set; }

		public List<DiscoveredProtocolContextBase> Protocols { get; private set; }

		public List<ActivityResultBase> ActivityResults { get; private set; }

		public T GetFirstFeatureOfType<T>() where T : DiscoveredFeatureBase
		{
			return Features.OfType<T>().FirstOrDefault();
		}

		public T GetFirstProtocolOfType<T>() where T : DiscoveredProtocolContextBase
		{
			return Protocols.OfType<T>().FirstOrDefault();
		}

		public void AddActivityResult(ActivityResultBase result)
		{
			ActivityResults.Add(result);
		}

		/// <summary>
		/// The ID of the discovered node the engine made of this endpoint; null before that.
		/// </summary>
		public int? GetNodeID()
		{
			return nodeId;
		}

		public void SetNodeID(int? id)
		{
			nodeId = id;
		}

		public string ToText()
		{
			return IPAddress == null || IPAddress.ToString() == Name ? Name : Name + " (" + IPAddress + ")";
		}
	}
}
