/*
 * String constants for class ids, filter operators and attribute names, used to build request
 * messages and to read ManagedObject attributes. The file also defines the status enum returned by
 * TryConnect.
 */
namespace ValteMex.NPM.UCS
{
    public static class UCSClasses
    {
        public const string equipmentPsu = "equipmentPsu";
        public const string equipmentFan = "equipmentFan";
        public const string topSystem = "topSystem";
        /// <summary>
        /// The constant name EthIf differs from the class id it sends, which is mgmtIf, and
        /// GetMgmtIf queries with it.
        /// </summary>
        public const string EthIf = "mgmtIf";
        public const string computeBlade = "computeBlade";
        public const string equipmentChassis = "equipmentChassis";
        public const string networkElement = "networkElement";
        /// <summary>
        /// Queried with a ge filter on EventRecord.created to fetch events from a given time
        /// onward.
        /// </summary>
        public const string eventRecord = "eventRecord";
    }

    public static class UCSFilterTypes
    { 
        /// <summary>
        /// These values become the child element name inside inFilter in the filter messages.
        /// </summary>
        public const string ge = "ge";
        public const string gt = "gt";
    }

    public static class UcsAttributes
    {
        /// <summary>
        /// The same key ManagedObject.DistinguishedName reads, and the one the DN filtering in
        /// UcsSystem depends on.
        /// </summary>
        public const string dn = "dn";

        public static class Manager
        {
            public const string systemUpTime = "systemUpTime";
            public const string mode = "mode";
            public const string name = "name";
            public const string currentTime = "currentTime";
        }

        public static class EventRecord
        {
            /// <summary>
            /// Compared with DateTime.ToString("s") text, which has the form yyyy-MM-ddTHH:mm:ss.
            /// </summary>
            public const string created = "created";
        }

        public static class Event
        {
            public const string affected = "affected";
            public const string created = "created";
            public const string descr = "descr";
            public const string id = "id";
            public const string severity = "severity";
        }

        public static class Fabric
        {
            public const string model = "model";
            public const string operability = "operability";
        }

        public static class FabricChassisEps
        {
            /// <summary>
            /// Attribute names for fabricChassisEp objects, a class whose id
            /// UcsSystem.GetFabricChassisEp passes as a literal rather than a constant here.
            /// </summary>
            public const string chassisId = "chassisId";
            public const string switchId = "switchId";
        }

        public static class MgmtIf
        {
            public const string extIp = "extIp";
            /// <summary>
            /// Kept as text, so any comparison with extIp values is a string match, not a parsed
            /// address check.
            /// </summary>
            public const string emptyIPAddress = "0.0.0.0";
        }

        public static class Chassis
        {
            public const string model = "model";
            public const string operState = "operState";
        }

        public static class PSU
        {
            public const string model = "model";
            public const string power = "power";
            public const string operState = "operState";
        }

        public static class FAN
        {
            public const string model = "model";
            public const string module = "module";
            public const string power = "power";
            public const string operState = "operState";
        }

        public static class Blade
        {
            public const string model = "model";
            public const string name = "name";
            public const string operState = "operState";
        }
    }

    /// <summary>
    /// Returned by TryConnect on IUcsConnection and passed through unchanged by
    /// UcsSystem.TryConnect.
    /// </summary>
    public enum UCSConnectionStatusEnum { LoginFailed, UnableToConnect, LoggedSucessfully}
}
