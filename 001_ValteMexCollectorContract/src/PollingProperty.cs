/*
 * Pairs an object type with a property name; equality and hashing use both strings, so equal pairs
 * work as dictionary keys.
 */
namespace ValteMex.Collector.Contract
{
    public class PollingProperty
    {
        public PollingProperty(string netObjectType, string propertyName)
        {
            NetObjectType = netObjectType;
            PropertyName = propertyName;
        }

        public string NetObjectType { get; private set; }
        public string PropertyName { get; private set; }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;

            var p = obj as PollingProperty;
            if (p == null) return false;
            return NetObjectType == p.NetObjectType && PropertyName == p.PropertyName;
        }

        public override int GetHashCode()
        {
            // Null parts hash as 0, so two all-null instances hash alike and are Equal.
            return (NetObjectType?.GetHashCode() ?? 0) * 31 + (PropertyName?.GetHashCode() ?? 0);
        }
    }
}
