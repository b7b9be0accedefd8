using System.Collections.Generic;
    
namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Represents the alert definition - active version loaded from database.
    /// </summary>
    public interface IAlertDefinition
    {
        /// <summary>
        /// Read-only view of an alert definition loaded for evaluation.
        /// </summary>
        int ID { get; }
        string Name { get; }
        int PropertyID { get; }
        int EngineID { get; }
        /// <summary>
        /// A set, so each net object appears only once.
        /// </summary>
        ISet<int> NetObjects { get; }
        bool NotifyEnabled { get; }

        string NotificationSettings { get; }
    }
}
