using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Linq;
using System.Reflection;
using System.Text;
using ValteMex.Serialization.Json.Binders;
using ValteMex.Serialization.Json.Observers.PropertyBag;
using ValteMex.Serialization.Json;

namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// Serialized as a "dictionary" element of item/key/value children; values go through a shared
    /// polymorphic serializer.
    /// </summary>
    [Serializable, XmlRoot("dictionary")]
    [PropertyBagMember]
    [System.Diagnostics.DebuggerDisplay("{PlanId} bag, {Count} properties")]
    public class PropertyBag : Dictionary<string, object>, IXmlSerializable
    {
        /// <summary>
        /// Delegate to handle lazy properties. See <see cref="TryGetValueIfKeyMissing" />
        /// </summary>
        /// <param name="bag">Bag on which unknown key was queried.</param>
        /// <param name="key">Queried key.</param>
        /// <param name="result">Value associated with the key.</param>
        /// <returns>Returns true, if the value for the key is known (either pre-determined or generated); false otherwise.</returns>
        public delegate bool TryGetValueIfKeyMissingDelegate(PropertyBag bag, string key, out object result);
        /// <summary>
        /// Property that allows to set a delegate that is called when the key is not found.
        /// If it returns true, it must return the value associated with the key as an out parameter.
        /// The returned value is not added to the dictionary.
        /// </summary>
        public TryGetValueIfKeyMissingDelegate TryGetValueIfKeyMissing { private get; set; }

        /// <summary>
        /// Also serves as the lock for the array snapshot and the cached serializer.
        /// </summary>
        private static List<Type> typesForSerialization = new List<Type>();

        // for performance reason
        private static Type[] arrayTypesForSerialization = null;

        /// <summary>
        /// Reset to null whenever a type is added, because an XmlSerializer's known types are fixed
        /// when it is built.
        /// </summary>
        private static XmlSerializer serializer = null;

        /// <summary>
        /// Scans assemblies already loaded and subscribes to later loads, so types tagged with the
        /// attribute register whenever their assembly arrives.
        /// </summary>
        static PropertyBag()
        {
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                AddTypesFromAssembly(assembly);
            }

            AppDomain.CurrentDomain.AssemblyLoad += (sender, args) => AddTypesFromAssembly(args.LoadedAssembly);
        
            // register wellknown collections
            AddTypeForSerialization(typeof (string[]));
        }

        /// <summary>
        /// Add a type to global list of types handled during Xml serizalization.
        /// </summary>
        /// <param name="t"></param>
        public static void AddTypeForSerialization(Type t)
        {
            // The blacklist check runs before the add, so a rejected type never reaches the list.
            lock (typesForSerialization)
            {
                BlackListBinder.CheckBlackListedType(t);

                if (!typesForSerialization.Contains(t))
                {
                    typesForSerialization.Add(t);
                    // Clears both caches so the next read rebuilds them with the new type.
                    arrayTypesForSerialization = null;
                    serializer = null;
                }
            }
        }

        /// <summary>
        /// Adds the types from assembly
        /// </summary>
        /// <param name="assembly"></param>
        private static void AddTypesFromAssembly(Assembly assembly)
        {
            try
            {
                // GetTypes throws when some types cannot load; the exception still carries the
                // types that did, with nulls for the rest.
                AddTypes(assembly.GetTypes());
            }
            catch (ReflectionTypeLoadException e)
            {
                // Types that failed to load appear as null entries and are skipped below.
                AddTypes(e.Types);
            }
        }

        private static void AddTypes(Type[] types)
        {
            if (types == null)
                throw new ArgumentNullException("types");

            foreach (var type in types) 
            {
                if (type == null)
                    continue;
    
                // A type whose attributes cannot be read, or that the blacklist rejects, is
                // skipped silently.
                try
                {
                    var descriptor = Attribute.GetCustomAttribute(type, typeof(PropertyBagMemberAttribute)) as PropertyBagMemberAttribute;
            
                    // An attribute without a Type registers the decorated class itself.
                    if (descriptor != null)
                        AddTypeForSerialization(descriptor.Type ?? type);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Lock-free read of the cached snapshot; only a cache miss takes the lock and rebuilds it.
        /// </summary>
        public static Type[] TypesForSerialization
        {
            get
            {
                var arrTypes = arrayTypesForSerialization;
                if (arrTypes != null)
                    return arrTypes;

                lock (typesForSerialization)
                {
                    return arrayTypesForSerialization = typesForSerialization.ToArray();
                }
            }
        }

        /// <summary>
        /// Double-checked: read the field once, then recheck under the lock so only one serializer
        /// is built per type set.
        /// </summary>
        private static XmlSerializer GetXmlSerializer()
        {
            var s = serializer;
            if (s == null)
            {
                lock (typesForSerialization)
                {
                    if (serializer == null)
                        serializer = new XmlSerializer(typeof(object), TypesForSerialization);
                    return serializer;
                }
            }
            return s;
        }

        /// <summary>
        /// Accumulates changes across calls; AcceptChanges afterwards clears them from the source
        /// so the next call sees only newer edits.
        /// </summary>
        public void RecordDataChanges(DataSet data)
        {
            var changes = data.GetChanges();

            // The first call stores the change set, which can be null when there are no changes;
            // later calls merge into it.
            if (dataChanges == null)
                dataChanges = changes;
            else if (changes != null)
                dataChanges.Merge(changes);

            // changes are stored, reset changes in original data tables
            data.AcceptChanges();
        }

        private DataSet dataChanges;

        public DataSet DataChanges { get { return dataChanges; } }

        public PropertyBag() { }

        public PropertyBag(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public PropertyBag(IDictionary<string, object> dictionary) : base(dictionary) { }


        public override string ToString()
        {
            var sb = new StringBuilder();
            foreach (var item in this)
            {
                sb.AppendFormat("{0}: {1}", item.Key, item.Value);
                sb.AppendLine();
            }
            return sb.ToString();
        }

        /// <summary>
        /// Gets value for specified key from the bag. If the value is missing, and delegate was provided for retrieving value if the key is missing
        /// (<see cref="TryGetValueIfKeyMissing"/>), then the value is retrieved, but not stored i nthe bag.
        /// Returns delegate result or NULL.
        /// </summary>
        /// <typeparam name="T">Type of retrieved value</typeparam>
        /// <param name="key">Key</param>
        /// <returns>Value or default value of specified type (null or 0).</returns>
        public T TryGet<T>(string key) where T : class
        {
            object result;
            // A stored value of another type yields null, the same as a missing key.
            if (TryGetValue(key, out result))
                return result as T;
            return TryGetValueIfKeyMissing != null && TryGetValueIfKeyMissing(this, key, out result) ? result as T : null;
        }

        /// <summary>
        /// Gets value for specified key from the bag. If the value is missing, and delegate was provided for retrieving value if the key is missing
        /// (<see cref="TryGetValueIfKeyMissing"/>), then the value is retrieved, but not stored i nthe bag.
        /// Throws if the key is not found.
        /// </summary>
        /// <typeparam name="T">Type of retrieved value</typeparam>
        /// <param name="key">Key</param>
        /// <returns>Value</returns>
        public T GetValue<T>(string key)
        {
            object result;
            if(!TryGetValue(key, out result))
                if (TryGetValueIfKeyMissing == null || !TryGetValueIfKeyMissing(this, key, out result))
                    throw new KeyNotFoundException(key);
            // Throws InvalidCastException when the stored value does not match T.
            return (T)result;
        }

        /// <summary>
        /// Gets value for specified key from the bag. If the value is missing, and delegate was provided for retrieving value if the key is missing
        /// (<see cref="TryGetValueIfKeyMissing"/>), then the value is retrieved, but not stored i nthe bag.
        /// Returns default value if the key is not present.
        /// </summary>
        /// <typeparam name="T">Type of retrieved value</typeparam>
        /// <param name="key">Key</param>
        /// <param name="defaultValue">Value to be returned if the key is missing</param>
        /// <returns>Value or defaultValue</returns>
        public T GetValue<T>(string key, T defaultValue)
        {
            object result;
            // The default is returned only when neither the dictionary nor the delegate supplies a
            // value; a stored null is returned as null.
            if (TryGetValue(key, out result))
                return (T)result;
            if (TryGetValueIfKeyMissing != null && TryGetValueIfKeyMissing(this, key, out result))
                return (T)result;
            return defaultValue;
        }

        /// <summary>
        /// Used only by the debugger display; a bag without a plan id shows "unknown".
        /// </summary>
        private string PlanId
        {
            get
            {
                object planId;
                // Reads the raw dictionary, so the missing-key delegate is not consulted.
                return TryGetValue("PollingPlanID", out planId) ? planId.ToString() : "unknown";
            }
        }


        /// <summary>
        /// Hides the base indexer, so reads fall back to the lazy delegate only through a
        /// PropertyBag reference, not through a Dictionary or IDictionary reference.
        /// </summary>
        public object this[string key]
        {
            get
            {
                // return value for the key (or throw KeyNotFoundException) 
                return GetValue<object>(key);
            }
            set
            {
                base[key] = value;
            }
        }

        /// <summary>
        /// Determines whether the specified key exists. Because the key might not exist in the dictionary it can be generated lazily.
        /// In this case the generated value is NOT cached, it's transient.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>
        ///   <c>true</c> if [contains key] [the specified key]; otherwise, <c>false</c>.
        /// </returns>
        public new bool ContainsKey(string key)
        {
            // The delegate runs for every missing key and its value is discarded, so a costly
            // generator pays that cost here too.
            bool res = base.ContainsKey(key);
            if (!res && TryGetValueIfKeyMissing != null)
            {
                object value;
                res = TryGetValueIfKeyMissing(this, key, out value);
            }

            return res;
        }

        #region IXmlSerializable Members

        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reads what WriteXml writes: a wrapper element of item/key/value children.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            var serializer = GetXmlSerializer();

            // Captured before Read, which moves past the start element; an empty wrapper yields an
            // empty bag.
            bool isEmptyElement = reader.IsEmptyElement;
            reader.Read();
            if (isEmptyElement)
                return;

            while (reader.NodeType != XmlNodeType.EndElement)
            {
                reader.ReadStartElement("item");
                reader.ReadStartElement("key");
                var key = reader.ReadContentAsString();
                reader.ReadEndElement();
                reader.ReadStartElement("value");
                object value = null;
                try
                {
                    // The direct read is tried first; on failure the value element is read again
                    // as a subtree.
                    value = serializer.Deserialize(reader);
                }
                catch (InvalidOperationException)
                {
                    using (var subReader = reader.ReadSubtree())
                    {
                        value = serializer.Deserialize(subReader);
                    }
                    // Closes the element the subtree reader consumed, before the shared value end
                    // below.
                    reader.ReadEndElement();
                }

                PropertyBagWhiteListCollector.LogObjectInfo(value, SerializationHelper.GetMethodFromStackTrace(), SerializationHelper.GetAssemblyName());
                reader.ReadEndElement();

                // Add throws on a duplicate key in the XML.
                Add(key, value);
                reader.ReadEndElement();
                reader.MoveToContent();
            }
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            var serializer = GetXmlSerializer();
            foreach (var key in Keys)
            {
                writer.WriteStartElement("item");
                writer.WriteStartElement("key");
                writer.WriteString(key);
                writer.WriteEndElement();
                writer.WriteStartElement("value");

                // The indexer consults the missing-key delegate, but every key here comes from the
                // dictionary itself.
                PropertyBagWhiteListCollector.LogObjectInfo(this[key], SerializationHelper.GetMethodFromStackTrace(), SerializationHelper.GetAssemblyName());
                
                serializer.Serialize(writer, this[key]);
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Deep copy by a binary round trip, so every value must be serializable; the binder checks
        /// types on the way back in. The delegate and the DataChanges set are not copied.
        /// </summary>
        public PropertyBag Clone()
        {
            using (var mem = new MemoryStream())
            {
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Binder = new BlackListBinder();
                foreach (var key in Keys)
                {
                    PropertyBagWhiteListCollector.LogObjectInfo(this[key], SerializationHelper.GetMethodFromStackTrace(), SerializationHelper.GetAssemblyName());
                }
                // Serializes the whole bag, so a value that cannot be serialized makes the clone
                // fail.
                formatter.Serialize(mem, this);
                mem.Position = 0;
                return (PropertyBag)formatter.Deserialize(mem);
            }
        }

        #endregion
    }
}
