namespace ValteMex.Collector.Contract
{
    public class MissingPluginException : CollectorException
    {
        /// <summary>
        ///  Creates an instance of <see cref="MissingPluginException"/>
        /// </summary>
        public MissingPluginException() : base("Plugin missing")
        {
        }
        
        /// <summary>
        /// Creates an instance of <see cref="MissingPluginException"/>
        /// </summary>
        /// <param name="pluginId">Id of the plugin</param>
        public MissingPluginException(string pluginId) : base("Plugin " + pluginId + " is missing")
        {
            // Null leaves PluginId null and the message with a blank ID.
            this.PluginId = pluginId;
        }

        public string PluginId { get; }
    }
}
