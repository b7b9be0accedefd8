using System.Collections.Generic;
using System.Linq;

namespace ValteMex.Collector.Contract
{
    public class MissingFeatureForPluginException : CollectorException
    {
        /// <summary>
        /// No plugin ID is recorded with this form; PluginId stays null.
        /// </summary>
        public MissingFeatureForPluginException() : base("No supported features found for plugin")
        {
        }
        /// <summary>
        ///  Creates an instance of <see cref="MissingFeatureForPluginException"/>
        /// </summary>
        /// <param name="pluginId">Id of the plugin</param>
        /// <param name="features">Polling features that were tried to search for on plugin</param>
        public MissingFeatureForPluginException(string pluginId, IEnumerable<string> features)
            : base("Could not find any supported features from [" + string.Join(",", features ?? Enumerable.Empty<string>()) + "] for plugin " + pluginId)
        {
            this.PluginId = pluginId;
        }

        public string PluginId { get; }
    }
}
