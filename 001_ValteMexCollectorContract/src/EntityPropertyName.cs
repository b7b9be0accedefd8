        
namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Values of standard entity properties.
    /// </summary>
    public static class EntityPropertyName
    {
        /// <summary>
        /// Unique identifier of entity.
        /// </summary>
        public const string ID = "ID";

        /// <summary>
        /// Polling period of entity.
        /// </summary>
        public const string PollInterval = "PollInterval";

        /// <summary>
        /// Port of agent at entity.
        /// </summary>
        public const string AgentPort = "AgentPort";

        /// <summary>
        /// Property specifies that the entity can be polled by the service core itself.
        /// If the core fails, the polling of the entity fails there.
        /// Otherwise the polling should be performed by an external machine reserved for legacy core 
        /// to minimize the influence of one poll on another one.
        /// </summary>
        public const string LegacyEngine = "LegacyEngine";

        /// <summary>
        /// Status of entity as set of bit flags which is result of polling.
        /// </summary>
        public const string Status = "Status";

        /// <summary>
        /// Licensing status of entity.
        /// </summary>
        public const string Licensed = "Licensed";

        /// <summary>
        /// Indication whether entity is licensed or not against Free Node.
        /// </summary>
        public const string UnManaged = "UnManaged";

        /// <summary>
        /// Indication whether entity is licensed or not against FreeIcmp Node.
        /// </summary>        
        public const string External = "External";

        /// <summary>
        /// Indication whether entity is licensed using freeIcmp Licensing model
        /// </summary>
        public const string UnlicensedPollingTags = "UnlicensedPollingTags";

        /// <summary>
        /// Agent address for polling
        /// </summary>
        public const string AgentAddress = "AgentAddress";

        /// <summary>
        /// Entity licensing status
        /// </summary>
        public const string LicensingStatus = "LicensingStatus";		
    }
}
