using System.Linq;

[assembly: System.Reflection.AssemblyVersion("2023.2.0.0")]
[assembly: System.Reflection.AssemblyFileVersion("2023.2.1.2035")]
[assembly: System.Reflection.AssemblyInformationalVersion("2023.2.1.2035+99d44514ee")]
[System.CodeDom.Compiler.GeneratedCode("Nerdbank.GitVersioning.Tasks", "3.5.119.9565")]
[System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
internal static class ThisAssembly
{
	internal const string AssemblyInformationalVersion = "2023.2.1.2035+99d44514ee";
	internal const string AssemblyFileVersion = "2023.2.1.2035";
	internal const string AssemblyVersion = "2023.2.0.0";
	internal const string AssemblyName = "ValteMex.Collector.Contract";
	internal const string AssemblyTitle = "ValteMex.Collector.Contract";
	internal const string RootNamespace = "ValteMex.Collector.Contract";
	internal const string GitCommitId = "99d44514eecf8384fe192f71f8997a4b8ebb8499";
	internal static readonly System.DateTime GitCommitDate = new System.DateTime(638197397360000000, System.DateTimeKind.Utc);
	internal const bool IsPrerelease = false;
	internal const bool IsPublicRelease = false;
	internal const string AssemblyConfiguration = "Release";
}
namespace ValteMex.Collector.Contract
{
	/// <summary>
	/// Provides a framework for collector result providers.
	/// </summary>
	public abstract class BaseResultProvider : System.MarshalByRefObject, ValteMex.Collector.Contract.IPlugin, ValteMex.Collector.Contract.IService
	{
		private readonly string additionalIdentification;
        public bool ThrowExceptions { get; set; }
        public System.Threading.CancellationToken Cancel => this.cancel.Token;

        /// <summary>
        /// A list of consumers registered to the result 
        /// </summary>
        private readonly System.Collections.Generic.List<ValteMex.Collector.Contract.IResultConsumer> consumers = new System.Collections.Generic.List<ValteMex.Collector.Contract.IResultConsumer>();
        private System.Threading.CancellationTokenSource cancel = new System.Threading.CancellationTokenSource();

        /// <summary>
        /// Creates a new instance of <see cref="T:ValteMex.Collector.Contract.BaseResultProvider" />.
        /// </summary>
        protected BaseResultProvider()
		{
		}

		/// <summary>
		/// Creates a new instance of <see cref="T:ValteMex.Collector.Contract.BaseResultProvider" />.
		/// </summary>
		protected BaseResultProvider(string additionalIdentification)
		{
			this.additionalIdentification = additionalIdentification;
		}

        /// <summary>
        /// Call this method to send new collector result.
        /// </summary>
        /// <param name="bag">Found entities.</param>
        protected void DataReady(ValteMex.Collector.Contract.PropertyBag bag)
		{
			System.Collections.Generic.List<ValteMex.Collector.Contract.IResultConsumer> current;
			lock (consumers)
			{
				current = new System.Collections.Generic.List<ValteMex.Collector.Contract.IResultConsumer>(consumers);
			}
			current.ForEach(n => n.OnProcessData(bag));
		}

        /// <summary>
        /// Called by the collector to subscribe consumer to the result pipe.
        /// </summary>
        public System.IDisposable Subscribe(ValteMex.Collector.Contract.IResultConsumer consumer)
		{
            lock (consumers)
            {
                if (!consumers.Contains(consumer))
                {
                    consumers.Add(consumer);
                }

                return new Unsubscriber(
                    n =>
                    {
                        lock (consumers)
                        {
                            consumers.Remove(n);
                        }
                    },
                    consumer);
            }
        }

        private class Unsubscriber : System.IDisposable
		{
			public Unsubscriber(System.Action<ValteMex.Collector.Contract.IResultConsumer> callback, ValteMex.Collector.Contract.IResultConsumer consumer)
			{
				this.disposeCallback = callback;
				this.consumer = consumer;
			}

			private System.Action<ValteMex.Collector.Contract.IResultConsumer> disposeCallback;
            private ValteMex.Collector.Contract.IResultConsumer consumer;

            public void Dispose() 
            {
                disposeCallback.Invoke(consumer);
            }
        }

        /// <summary>
        /// Called when the plugin is about to start, within a bootstrap operation.
        /// </summary>
        public virtual void Start()
		{
		}

        /// <summary>
        /// Called when the plugin is stopped.
        /// </summary>
        public virtual void Stop()
		{
		}

        /// <summary>
        /// Called when the plugin is about to be initialized.
        /// </summary>
        public virtual void Initialize(ValteMex.Collector.Contract.ICollectorApp collector)
		{
			if (collector == null)
			{
				throw new System.ArgumentNullException("collector");
			}

			collector.Shutdown += this.collector_Shutdown;
			collector.Startup += this.collector_Startup;
		}

		private void collector_Startup(object sender, System.EventArgs e)
		{
			this.cancel = new System.Threading.CancellationTokenSource();
			this.Start();
		}

		private void collector_Shutdown(object sender, System.EventArgs e)
		{
			this.cancel.Cancel();
			this.Stop();
		}

		public override string ToString()
		{
			if (string.IsNullOrEmpty(this.additionalIdentification))
			{
				return this.GetType().FullName;
			}
			else
			{
				return this.GetType().FullName + "[" + this.additionalIdentification + "]";
			}
		}
	}
    public static class BulkEntityChangeProcessor
    {
        public static void ProcessEntitiesChanges(ValteMex.Collector.Contract.SyncReason defaultSyncReason, string reason, System.Collections.Generic.IEnumerable<ValteMex.Collector.Contract.Entity> processedEntities, System.Action<System.Collections.Generic.IEnumerable<ValteMex.Collector.Contract.EventEntityChangedArgs>> bulkAction)
        {
            if (string.IsNullOrEmpty(reason)) { throw new System.ArgumentNullException(nameof(reason)); }
            if (processedEntities == null) { throw new System.ArgumentNullException(nameof(processedEntities)); }

            var changes = CollectResolvedChanges(reason, processedEntities);
            var eventsArg = CreateEventEntityChangedArgsList(reason, defaultSyncReason, changes);

            // pass all event arguments at once
            if (bulkAction != null)
            {
                bulkAction(eventsArg);
            }

            // notify all subscribers changes are saved
            changes.Where(ch => ch.Item2 != null).Select(ch => ch.Item2)
               .ToList()
               .ForEach(cs => cs.SourceEntity.NotifyChangeSubscribers(cs));
        }

        public static System.Collections.Generic.List<ValteMex.Collector.Contract.EventEntityChangedArgs> CollectEntityChanges(ValteMex.Collector.Contract.SyncReason defaultSyncReason, string reason, ValteMex.Collector.Contract.Entity processedEntity)
        {
            if (string.IsNullOrEmpty(reason)) { throw new System.ArgumentNullException(nameof(reason)); }
            if (processedEntity == null) { throw new System.ArgumentNullException(nameof(processedEntity)); }

            var changes = CollectResolvedChanges(reason, new[] { processedEntity });
            return CreateEventEntityChangedArgsList(reason, defaultSyncReason, changes);
        }

        private static System.Collections.Generic.List<(Entity, EntityChangeSet)> CollectResolvedChanges(string reason, System.Collections.Generic.IEnumerable<Entity> processedEntities)
        {
            return processedEntities
               .Select(e =>
               {
                   // get a change set for each entity
                   var csData = e.CollectResolvedChanges(reason);
                   return (entity: e, csData);
               })
               .ToList();
        }

        private static System.Collections.Generic.List<ValteMex.Collector.Contract.EventEntityChangedArgs> CreateEventEntityChangedArgsList(string reason, ValteMex.Collector.Contract.SyncReason defaultSyncReason, System.Collections.Generic.List<(Entity, EntityChangeSet)> changes)
        {
            var eventsArg = new System.Collections.Generic.List<EventEntityChangedArgs>();
            foreach (var (e, csData) in changes)
            {
                if (csData == null) // if no changes, default sync is still needed to update entity date
                {
                    eventsArg.Add(new EventEntityChangedArgs(e, reason, defaultSyncReason));
                }
                else
                {
                    if (csData.ProcessingArgs != null) { eventsArg.Add(csData.ProcessingArgs); }
                    if (csData.ProviderArgs != null) { eventsArg.Add(csData.ProviderArgs); }
                }
            }

            foreach (EventEntityChangedArgs e in eventsArg)
            {
                e.ChangeProperties.Remove("Licensed");
                e.ChangeProperties.Remove("UnlicensedPollingTags");
                e.ChangeProperties.Remove("LegacyEngine");
            }
            return eventsArg;
        }
    }

	/// <summary>
	/// Represents CollectorException and the errors within the system.
	/// </summary>
	public class CollectorException : System.Exception
	{
		/// <summary>
		/// Creates a new instance of the CollectorExceptiception.
		/// </summary>
		public CollectorException()
			: base("An error occured in the collector")
		{
		}

		/// <summary>
		/// Creates a new instance of the CollectorExceptiception.
		/// </summary>
		public CollectorException(System.String message) : base(message) { }

		/// <summary>
		/// Creates a new instance of the CollectorExceptiception.
		/// </summary>
		public CollectorException(System.String message, System.Exception innerException) : base(message, innerException) { }

		/// <summary>
		/// Creates a new instance of the CollectorExceptiception.
		/// </summary>
		public CollectorException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
	}
	public class CollectorWcfSettings
	{
		private const string PollingControllerRoute = "valtemex/collector/pollingcontrollerservice";
		private const string RemoteDataProcessorRoute = "valtemex/collector/remotedataprocessor";
		private const string LocalHostname = "localhost";
		private const int SharedPort = 17777;
		private const string NetTcpProtocol = "net.tcp";

		public static System.Uri GetPollingControllerAddress()
		{
			return new System.Uri(GetBaseAddress(LocalHostname), PollingControllerRoute);
		}

		public static System.Uri GetRemoteDataProcessorAddress()
		{
			return new System.Uri(GetBaseAddress(LocalHostname), RemoteDataProcessorRoute);
		}

		public static System.ServiceModel.Channels.Binding CreateBinding()
		{
            return new System.ServiceModel.NetTcpBinding
            {
                TransferMode = System.ServiceModel.TransferMode.StreamedResponse,
                MaxBufferSize = int.MaxValue,
                MaxReceivedMessageSize = int.MaxValue,
                PortSharingEnabled = true,
                ReaderQuotas = new System.Xml.XmlDictionaryReaderQuotas()
                {
                    MaxStringContentLength = int.MaxValue,
                    MaxArrayLength = int.MaxValue
                },
                Security =
                {
                    Mode = System.ServiceModel.SecurityMode.Transport,
                    Transport =
                    {
                        ClientCredentialType = System.ServiceModel.TcpClientCredentialType.Certificate,
                        SslProtocols = ValteMex.Orion.Channels.SslProtocolProvider.GetDefaultProtocols()
                    }
                }
            };
		}

		private static System.Uri GetBaseAddress(string hostname)
		{
			if (hostname == null) { throw new System.ArgumentNullException("hostname"); }
			return new System.UriBuilder(NetTcpProtocol, hostname, SharedPort).Uri;
		}
	}
    [System.Serializable]
	public sealed class DataContext : System.IEquatable<ValteMex.Collector.Contract.DataContext>
	{
        public string Data { get; set; }

        public string PrivateData { get; set; }

		public static readonly ValteMex.Collector.Contract.DataContext Empty = new ValteMex.Collector.Contract.DataContext();

        public override bool Equals(object obj)
		{
			return this.Equals(obj as ValteMex.Collector.Contract.DataContext);
		}

		public override int GetHashCode()
		{
			return (Data?.GetHashCode() ?? 0) * 31 + (PrivateData?.GetHashCode() ?? 0);
		}

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "ValteMex.Collector.Contract.DataContext.Equals(ValteMex.Collector.Contract.DataContext)")]
		public bool Equals(ValteMex.Collector.Contract.DataContext x)
		{
			if (x == null)
			{
				return false;
			}
			if (!string.Equals(Data, x.Data))
			{
				return false;
			}
			if (!string.Equals(PrivateData, x.PrivateData))
			{
				return false;
			}
			return true;
		}

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "ValteMex.Collector.Contract.DataContext.Equals(ValteMex.Collector.Contract.DataContext)")]
		public static bool Equals(ValteMex.Collector.Contract.DataContext x, ValteMex.Collector.Contract.DataContext y)
		{
			if (x != null)
			{
				return x.Equals(y);
			}
			else if (y == null)
			{
				return true;
			}
			return false;
		}

		public override string ToString()
		{
			return string.Format("{0}:{1}", Data, PrivateData?.GetHashCode());
		}
	}
    /// <summary>
    /// Represents an entity which is scanned by the collector.
    /// </summary>
    [System.Serializable]
	[System.Runtime.Serialization.DataContractAttribute(Name = "Entity", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
	[System.Diagnostics.DebuggerDisplay("{EntityIdentifier}, dirty: {IsDirty}")]
	public class Entity
	{
        public Entity() { }

		private int _id;

		private string _fullType;

		private string _netObjectType;

		private string _entityIdentifier;

		private string _parentEntityIdentifier;

        private System.Collections.Generic.Dictionary<string, EntityProperty> _properties = new System.Collections.Generic.Dictionary<string, EntityProperty>();

		/// <summary>
		/// List of changed properties
		/// </summary>
		[System.Runtime.Serialization.DataMemberAttribute(Name = "Changed")]
		private System.Collections.Generic.HashSet<string> _propertiesChanged = new System.Collections.Generic.HashSet<string>();

		[System.Runtime.Serialization.DataMemberAttribute(Name = "PendingPropertiesFromParent", IsRequired = false)]
		public System.Collections.Generic.IList<string> PendingPropertiesFromParent = new System.Collections.Generic.List<string>();

		private System.Collections.Generic.Dictionary<string, object> _tmpProperties;

		/// <summary>
		/// Used to save Properties dictionary as a compressed blob
		/// </summary>
		[System.Runtime.Serialization.DataMemberAttribute(IsRequired = false, EmitDefaultValue = true, Name = "Compressed")]
		private byte[] CompressedProperties;

        /// <summary>
        /// Unique Id of a node in a database.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute(Name = "Id")]
        public int Id
        {
            get { return this._id; }
            set { this._id = value; }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "NetObjectType")]
        public string NetObjectType
        {
            get { return this._netObjectType; }
            set { this._netObjectType = value; }
        }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "FullType")]
        public string FullType
        {
            get { return this._fullType; }
            set { this._fullType = value; }
        }

        /// <summary>
        /// Id which uniquely identifies parent entity.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute(Name = "ParentEntityIdentifier")]
        public string ParentEntityIdentifier
        {
            get { return _parentEntityIdentifier; }
            set
            {
                if (_parentEntityIdentifier != value)
                {
                    OnParentEntityIdentifierChanging(value);
                    _parentEntityIdentifier = value;
                }
            }
        }

        /// <summary>
        /// True, if this entity has a parent entity.
        /// </summary>
        public bool HasParent { get { return !string.IsNullOrEmpty(ParentEntityIdentifier); } }

        /// <summary>
        /// Unique identifier of this entity.
        /// </summary>
        public string EntityIdentifier
        {
            get
            {
                if (_entityIdentifier == null)
                {
                    _entityIdentifier = GenerateEntityId(NetObjectType, this.Id);
                }
                return _entityIdentifier;
            }
        }

        public bool Licensed
        {
            get => GetPropertyValue("Licensed", false);
            internal set => SetPropertyValue("Licensed", value);
        }

		/// <summary>
		/// Moves pending properties configured by data providers to the actual instance properties.
		/// </summary>
		public void AssignPendingPropertiesFromParent(ValteMex.Collector.Contract.Entity parent)
		{
			foreach (var x in PendingPropertiesFromParent)
			{
				EntityProperty property;
				if (parent.Properties.TryGetValue(x, out property))
				{
					SetPropertyValue(x, property.Value);
				}
			}

			PendingPropertiesFromParent.Clear();
		}

		public ValteMex.Collector.Contract.PollingTags.LicensingStatus LicensingStatus
		{
			get => GetPropertyValue("LicensingStatus", ValteMex.Collector.Contract.PollingTags.LicensingStatus.None);
			set => SetPropertyValue("LicensingStatus", value);
		}
        public System.Collections.Generic.List<ValteMex.Collector.Contract.PollingTags.PollingTag> UnlicensedPollingTags
        {
            get
            {
                var unlicPtags = GetPropertyValue<System.Collections.Generic.List<ValteMex.Collector.Contract.PollingTags.PollingTag>>("UnlicensedPollingTags", null);
                if (unlicPtags == null)
                {
                    unlicPtags = new System.Collections.Generic.List<ValteMex.Collector.Contract.PollingTags.PollingTag>();
                    this.AddNewProperty("UnlicensedPollingTags", unlicPtags);
                }
                return unlicPtags;
            }
            set
            {
                SetPropertyValue("UnlicensedPollingTags", value);
            }
        }

        public int Status
        {
            get => GetPropertyValue("Status", 0);
            set => SetPropertyValue("Status", value);
        }

        public bool IsDirty => _propertiesChanged.Count > 0;

        [System.Runtime.Serialization.DataMemberAttribute(Name = "Properties")]
		internal System.Collections.Generic.Dictionary<string, EntityProperty> Properties
		{
			get { return _properties; }
			set { _properties = value; }
		}

		private System.Collections.Generic.Dictionary<string, object> TmpProperties
		{
			get
			{
				if (_tmpProperties == null)
				{
					lock (this)
					{
						if (_tmpProperties == null)
						{
							_tmpProperties = new System.Collections.Generic.Dictionary<string, object>();
						}
					}
				}

				return _tmpProperties;
			}
		}

		private static System.Collections.Generic.List<ValteMex.Collector.Contract.IEntityPropertySetter> setters = new System.Collections.Generic.List<ValteMex.Collector.Contract.IEntityPropertySetter>();

		internal static void RegisterEntityPropertySetter(ValteMex.Collector.Contract.IEntityPropertySetter setter)
		{
			if (setter == null)
			{
				throw new System.ArgumentNullException("setter");
			}

			setters = new System.Collections.Generic.List<ValteMex.Collector.Contract.IEntityPropertySetter>(setters)
			{
				setter
			};
		}

		internal static void ClearEntityPropertySetters()
		{
			setters = new System.Collections.Generic.List<IEntityPropertySetter>();
		}

        internal static bool NeedToResolveEntity(ValteMex.Collector.Contract.Entity entity, EntityProperty property, object value)
		{
			if (!property.NeedResolve)
			{
				return false;
			}

			if (setters.Count == 0)
			{
				return false;
			}

			return setters.Any(n => n.NeedResolveChanges(entity, property, value));
		}

		public System.Collections.Generic.List<ValteMex.Collector.Contract.EntityProperty> GetProperties()
		{
			lock (SyncObject)
			{
				return new System.Collections.Generic.List<ValteMex.Collector.Contract.EntityProperty>(_properties.Values);
			}
		}

		internal EntityProperty Item(string name)
		{
			lock (SyncObject)
			{
				return _properties[name];
			}
		}

        internal event System.EventHandler<ValteMex.Collector.Contract.EventEntityChangedArgs> EntityChanged;

        internal event System.EventHandler<ValteMex.Collector.Contract.EventParentEntityIdentifierChangingArgs> ParentEntityIdentifierChanging;

        private void OnParentEntityIdentifierChanging(string newParentIdentifier)
		{
			if (ParentEntityIdentifierChanging != null)
			{
				ParentEntityIdentifierChanging(this, new ValteMex.Collector.Contract.EventParentEntityIdentifierChangingArgs(this, newParentIdentifier));
			}
		}

		private void PropertyChanged(ValteMex.Collector.Contract.EntityProperty property)
		{
			_propertiesChanged.Add(property.Name);
		}

		/// <summary>
		/// Property change notification, acquires the lock on the whole property dictionary
		/// </summary>
		private void PropertyChangedInLock(ValteMex.Collector.Contract.EntityProperty property)
		{
			lock (SyncObject)
			{
				PropertyChanged(property);
			}
		}

		public void SetPropertyValue(string name, object value)
		{
			EntityProperty property;
            lock (SyncObject)
            {
                if (!_properties.TryGetValue(name, out property))
                {
                    property = new EntityProperty(name, value);
                    _properties.Add(name, property);
                    PropertyChanged(property);
                    return;
                }
            }
            lock (property)
            {
                if (NeedToResolveEntity(this, property, value))
                {
                    ResolveChanges("SetPropertyValue");
                }

                if (property.SetValue(value, EntityProperty.executionContextValueSource.Value))
                {
                    PropertyChangedInLock(property);
                }
            }
		}

		/// <summary>
		///  Try to get cloned property from the entity synchronously.
		/// </summary>
		/// <param name="name">Name of the property.</param>
		/// <param name="property">Cloned property.</param>
		/// <returns>True if the property exists, false if not.</returns>
		public bool TryGetProperty(string name, out ValteMex.Collector.Contract.EntityProperty property)
		{
			lock (SyncObject)
			{
				if (_properties.TryGetValue(name, out property))
				{
					property = property.Clone();
					return true;
				}
				return false;
			}
		}

		public object TryGetPropertyValue(string name)
		{
			lock (SyncObject)
			{
				if (_properties.ContainsKey(name))
				{
					return _properties[name].Value;
				}

				return null;
			}
		}

		private void ClearDirtyNoLock()
		{
			_propertiesChanged.Clear();
		}

		internal void ClearDirty()
		{
			lock (SyncObject)
			{
				ClearDirtyNoLock();
			}
		}

		public T TryGetPropertyValue<T>(string name)
		{
            TryGetPropertyValue(name, out T value);
			return value;
		}

		public bool TryGetPropertyValue<T>(string name, out T value)
		{
			bool res = false;
			lock (SyncObject)
			{
				EntityProperty property;
				if (_properties.TryGetValue(name, out property))
				{
					value = (T)property.Value;
					res = true;
				}
				else
				{
					value = default(T);
				}
			}

			return res;
		}

		public object GetPropertyValue(string name)
        {
            return GetPropertyValue<object>(name);
        }

		public T GetPropertyValue<T>(string name)
		{
			lock (SyncObject)
			{
				EntityProperty value;
				if (!_properties.TryGetValue(name, out value))
				{
					throw new System.ArgumentOutOfRangeException(
						nameof(name),
						$"Could not read property \"{name}\" from entity {EntityIdentifier}.  It has {_properties.Count} properties.");
				}

				return (T)value.Value;
			}

		}

		public T GetPropertyValue<T>(string name, T defaultValue)
		{
			lock (SyncObject)
			{
				EntityProperty value;
				if (!_properties.TryGetValue(name, out value))
				{
					return defaultValue;
				}

				return (T)value.Value;
			}
		}

		public void SetTmpPropertyValue(string name, object value)
		{
			lock (TmpProperties)
			{
				if (TmpProperties.ContainsKey(name))
				{
					TmpProperties[name] = value;
				}
				else
				{
					TmpProperties.Add(name, value);
				}
			}
		}

		public T GetTmpPropertyValue<T>(string name, T defaultValue)
		{
			lock (TmpProperties)
			{
				object value;
				if (!TmpProperties.TryGetValue(name, out value))
				{
					return defaultValue;
				}

				return (T)value;
			}
		}

		public bool ExistsTmpProperty(string name)
		{
			lock (TmpProperties)
			{
				return TmpProperties.ContainsKey(name);
			}
		}

		public bool RemoveTmpProperty(string name)
		{
			lock (TmpProperties)
			{
				return TmpProperties.Remove(name);
			}
		}

		public bool ExistsProperty(string name)
		{
			lock (SyncObject)
			{
				return _properties.ContainsKey(name);
			}
		}

		public void SetDirtyProperty(string name)
        {
            lock (this.SyncObject)
			{
                if (_properties.TryGetValue(name, out var ep))
                {
                    ep.Dirty = true;
                    this.PropertyChanged(ep);
                }
			}
        }

		public bool RemoveProperty(string name)
		{
			lock (SyncObject)
			{
				_propertiesChanged.Remove(name);
				return _properties.Remove(name);
			}
		}

		public ValteMex.Collector.Contract.Entity Clone()
		{
			lock (SyncObject)
			{
				var compress = CompressOnSerialization;
				try
				{
					CompressOnSerialization = false;
					using (var stream = new System.IO.MemoryStream())
					{
						var serializer = new System.Runtime.Serialization.DataContractSerializer(GetType());

						serializer.WriteObject(stream, this);
						stream.Position = 0;

						return (ValteMex.Collector.Contract.Entity)serializer.ReadObject(stream);
					}
				}
				finally
				{
					CompressOnSerialization = compress;
				}
			}
		}

		public static string GenerateEntityId(string entityPrefix, int Id)
		{
			return entityPrefix + ":" + Id;
		}

        /// <summary>
        /// Returns object has a lock.
        /// </summary>
        internal object SyncObject
        {
            get { return _properties; }
        }

        /// <summary>
        /// Merges parameters.
        /// </summary>
        /// <param name="entity">Entity.</param>
        internal bool Merge(Collector.Contract.Entity entity)
        {
            bool result = false;

            ParentEntityIdentifier = entity.ParentEntityIdentifier;

            lock (entity.SyncObject)
            {
                foreach (var item in entity.Properties)
                {
                    if (MergeProperty(item.Value))
                    {
                        result = true;
                    }
                }
            }

            return result;
        }

        private bool MergeProperty(EntityProperty property)
        {
            EntityProperty currentProp;
            lock (SyncObject) {
                if (!Properties.TryGetValue(property.Name, out currentProp))
                {
                    currentProp = property.Clone();
                    currentProp.Dirty = true;
                    currentProp.ValueSource = EntityPropertySource.DataProvider;
                    Properties.Add(currentProp.Name, currentProp);
                    PropertyChanged(currentProp);
                    return true;
                }

                if (!currentProp.AllowMerge(property))
                {
                    return false;
                }
            }

            lock (currentProp)
            {
                if (NeedToResolveEntity(this, currentProp, property.Value))
                {
                    ResolveChanges("MergeProperty");
                }

                var changed = currentProp.SetValue(property.Value, EntityPropertySource.DataProvider);
                if (changed)
                {
                    currentProp.Timestamp = property.Timestamp;
                    PropertyChangedInLock(currentProp);
                }

                return changed;
            }
        }

        internal void ResetDataProviderChanges()
		{
			lock (SyncObject)
			{
				foreach (var prop in _properties)
				{
					if (prop.Value.ValueSource == EntityPropertySource.DataProvider)
					{
							prop.Value.Reset();
					}
				}
			}
		}

		public bool ResolveChanges(string reason)
		{
            var changes = CollectResolvedChanges(reason);
			if (changes == null)
			{
				return false;
			}
            NotifyChangeSubscribers(changes);
			return true;
		}

		internal EntityChangeSet CollectResolvedChanges(string reason)
        {
            // internal collections of all changed properties
            var changedProperties = new System.Collections.Generic.List<ValteMex.Collector.Contract.EntityProperty>();

            EventEntityChangedArgs processingArgs = null;
            EventEntityChangedArgs providerArgs = null;

            lock (SyncObject)
            {
                // no changes, no need to process
                if (_propertiesChanged.Count == 0)
                {
                    return null;
                }

                foreach (var prop in _propertiesChanged.Select(name => _properties[name]).Where(prop => prop.NeedResolve))
                {
                    EventEntityChangedArgs args;
                    if (prop.ValueSource == EntityPropertySource.DataProvider)
                    {
                        if (providerArgs == null)
                        {
                            providerArgs = new EventEntityChangedArgs(this, reason, SyncReason.Database);
                        }

                        args = providerArgs;
                    }
                    else
                    {
                        if (processingArgs == null)
                        {
                            processingArgs = new EventEntityChangedArgs(this, reason, SyncReason.Processing);
                        }

                        args = processingArgs;
                    }

                    args.ChangeProperties[prop.Name] = prop.Clone();
                    if (prop.Changed)
                    {
                        // changes in the local argument need to be propagated to the merged one
                        args.PropertyFeeds |= prop.ValueFeeds;
                    }

                    changedProperties.Add(prop);
                    prop.ResetPending();
                }

                ClearDirtyNoLock();
            }

            // no properties marked to resolve changes
            if (providerArgs == null && processingArgs == null)
            {
                return null;
            }

            return new EntityChangeSet(this, changedProperties, providerArgs, processingArgs);
        }

        internal void NotifyChangeSubscribers(EntityChangeSet changeSet)
        {
            if (changeSet == null) { throw new System.ArgumentNullException(nameof(changeSet)); }
            if (changeSet.SourceEntity != this) { throw new System.InvalidOperationException("Given change set does not belong to this entity."); }

            // trigger processing args first, needed by provider eg. during module restart
            if (changeSet.ProcessingArgs != null) { EntityChanged?.Invoke(this, changeSet.ProcessingArgs); }
            if (changeSet.ProviderArgs != null) { EntityChanged?.Invoke(this, changeSet.ProviderArgs); }

            lock (SyncObject)
            {
                changeSet.ResetFinishPendingOnChangedProperties();
            }
        }
        
		public static void DecomposeIdentifier(string entityIdentifier, out string netObjectType, out int id)
		{
			var parts = entityIdentifier.Split(new[] { ':' });
			if (parts.Length != 2) { throw new System.ArgumentOutOfRangeException(nameof(entityIdentifier), entityIdentifier); }
			netObjectType = parts[0];
			id = int.Parse(parts[1], System.Globalization.CultureInfo.InvariantCulture);
		}

        public bool HasAgent => !string.IsNullOrEmpty(this.AgentAddress);

        public string AgentAddress
        {
            get => GetPropertyValue("AgentAddress", (string)null);
            set => SetPropertyValue("AgentAddress", value);
        }

        public string LegacyEngine
        {
            get => GetPropertyValue("LegacyEngine", (string)null);
            internal set => SetPropertyValue("LegacyEngine", value);
        }

        private void AddNewProperty(string name, object value)
        {
            var prop = new EntityProperty(name, value);
            _properties.Add(name, prop);
        }

        [System.Runtime.Serialization.OnSerializing]
		private void OnSerializing(System.Runtime.Serialization.StreamingContext context)
		{
			serializationWasCompressed = IsCompressed;
			if (CompressOnSerialization)
			{
				Compress();
			}
		}

		[System.Runtime.Serialization.OnSerialized]
		private void OnSerialized(System.Runtime.Serialization.StreamingContext context)
		{
			if (!serializationWasCompressed)
			{
				Decompress();
			}
		}


		[System.Runtime.Serialization.OnDeserialized]
		internal void OnDeserialized(System.Runtime.Serialization.StreamingContext context)
		{
			//Intern all string to save memory
			_fullType = _fullType != null ? string.Intern(_fullType) : null;
			_entityIdentifier = _entityIdentifier != null ? string.Intern(_entityIdentifier) : null;
			_netObjectType = _netObjectType != null ? string.Intern(_netObjectType) : null;
			_parentEntityIdentifier = _parentEntityIdentifier != null ? string.Intern(_parentEntityIdentifier) : null;
			Decompress();
			InternalizeProperties();
			PendingPropertiesFromParent = new System.Collections.Generic.List<string>(PendingPropertiesFromParent ?? new string[0]);
			CompressOnSerialization = true;
		}

		internal void InternalizeProperties()
		{
			if (_properties == null || _properties.Count == 0)
			{
				return;
			}

			var tmp = _properties;
			_properties = new System.Collections.Generic.Dictionary<string, EntityProperty>(tmp.Count);
			foreach (var kvp in tmp)
			{
				string key = string.Intern(kvp.Key);

				//also set the name in the value, string interning this value as well...
				kvp.Value.Name = key;
				_properties.Add(key, kvp.Value);
			}
			tmp = null;
		}

		internal void Compress()
		{
			if (IsCompressed) return;
			using (var stream = new System.IO.MemoryStream())
			using (var gzipStream = new System.IO.Compression.GZipStream(stream, System.IO.Compression.CompressionMode.Compress))
			{
                new System.Runtime.Serialization.DataContractSerializer(typeof(System.Collections.Generic.Dictionary<string, EntityProperty>))
                    .WriteObject(gzipStream, Properties);
                gzipStream.Close();
                CompressedProperties = stream.ToArray();
                this.Properties = null;
            }
        }

		internal void Decompress()
		{
            if (!IsCompressed) return;
			using (var stream = new System.IO.MemoryStream(CompressedProperties))
			using (var gzipStream = new System.IO.Compression.GZipStream(stream, System.IO.Compression.CompressionMode.Decompress))
			{
                this.Properties = (System.Collections.Generic.Dictionary<string, ValteMex.Collector.Contract.EntityProperty>)
                    new System.Runtime.Serialization.DataContractSerializer(typeof(System.Collections.Generic.Dictionary<string, EntityProperty>))
                    .ReadObject(gzipStream);
                CompressedProperties = null;
            }

			this.InternalizeProperties();
		}

		internal bool IsCompressed
		{
			get { return CompressedProperties != null; }
		}

		internal System.DateTime NextSync
		{
			get;
			set;
		}

		internal bool CompressOnSerialization = true;
		private bool serializationWasCompressed;
	}
}
