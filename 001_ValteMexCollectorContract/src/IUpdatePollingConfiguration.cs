using System.Collections.Generic;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Interface that allows to ask which properties are processed by a particular plan
    /// </summary>
    public interface IUpdatePollingConfiguration
    {
        /// <summary>
        /// Gets the polling entity properties.
        /// </summary>
        /// <returns>List of polling entity properties</returns>
        List<PollingProperty> GetPollingEntityProperties();
    }
}
