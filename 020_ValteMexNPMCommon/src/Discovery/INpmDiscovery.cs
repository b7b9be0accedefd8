using System.Collections.Generic;
using ValteMex.NPM.Common.Models.Discovery;

namespace ValteMex.NPM.Common.Discovery
{
	/// <summary>
	/// An interface-discovery plug-in: it asks the device the configuration names for its interfaces.
	/// The job loads it by assembly path and type name, so it needs a public parameterless constructor.
	/// </summary>
	public interface INpmDiscovery
	{
		IEnumerable<DiscoveredInterface> DoDiscovery(NpmDiscoveryConfiguration configuration);
	}
}
