using System.Collections.Generic;
using System.Linq;

namespace ValteMex.Orion.Core.Common.Indications
{
	public enum IndicationType
	{
		DISCOVERY_IMPORT_VIM_INDICATION
	}

	/// <summary>
	/// An event published on the Orion indication bus: its type and named values.
	/// </summary>
	public interface IIndication
	{
		IndicationType IndicationType { get; }

		IDictionary<string, object> IndicationProperties { get; }
	}

	/// <summary>
	/// Published after a discovery import: which discovered nodes became which Orion nodes.
	/// </summary>
	public class DiscoveryImportVimIndication : IIndication
	{
		private readonly Dictionary<string, object> properties = new Dictionary<string, object>();

		public DiscoveryImportVimIndication(IndicationType indicationType, int profileId, Dictionary<int, int> discoveredToOrionNodes)
		{
			IndicationType = indicationType;
			properties["ProfileID"] = profileId;
			properties["Nodes"] = string.Join(",", discoveredToOrionNodes.Select(pair => pair.Key + ":" + pair.Value));
		}

		public IndicationType IndicationType { get; private set; }

		public IDictionary<string, object> IndicationProperties
		{
			get { return properties; }
		}
	}
}
