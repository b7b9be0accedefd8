using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Threading;

namespace ValteMex.Collector.Contract
{
	/// <summary>
	/// Represents set of props to be polled.
	/// </summary>
	[Serializable]
	[DataContract(Name = "EntityProperty", Namespace = "http://schemas.valtemex.com/2009/07/Poller")]
	[KnownType(typeof(PollingTags.LicensingStatus))]
	[KnownType(typeof(List<PollingTags.PollingTag>))]
	public class EntityProperty
	{
		/// <summary>
		/// Per-thread default source for new properties; starts as DataProcessing on each thread
		/// until UseContextValueSource changes it.
		/// </summary>
		internal static ThreadLocal<EntityPropertySource> executionContextValueSource = new ThreadLocal<EntityPropertySource>(() => EntityPropertySource.DataProcessing);
		private static TimestampProvider defaultTimeStampProvider = new TimestampProvider();
		/// <summary>
		/// All threads share one default provider unless a thread swaps in its own.
		/// </summary>
		internal static ThreadLocal<TimestampProvider> timestampProvider = new ThreadLocal<TimestampProvider>(() => defaultTimeStampProvider);

		/// <summary>
		/// Restores the previous per-thread value source on Dispose, so nested
		/// UseContextValueSource scopes unwind in order.
		/// </summary>
		private class ReturnContext : IDisposable
		{
			private EntityPropertySource value;
			public ReturnContext(EntityPropertySource value)
			{
				this.value = value;
			}

			public void Dispose()
			{
				executionContextValueSource.Value = value;
			}
		}

		private string _name;
		/// <summary>
		/// Only value and timestamp are data members; the name and all flags are not carried by
		/// DataContract serialization.
		/// </summary>
		[DataMember(Name = "Value")]
		private object _value;
		[DataMember(Name = "Timestamp")]
		private DateTime _timestamp;
		private object _previousValue;
		private EntityPropertySource _propertySource;
		private EntityPropertySource _pendingPropertySource;

		/// <summary>
		/// Creates new instance of property with given name and value
		/// </summary>
		/// <param name="name">Name to use for the polled property</param>
		/// <param name="value">Value of that property</param>
		public EntityProperty(string name, object value)
		{
			// The timestamp comes from the calling thread's provider, so a thread with a swapped
			// provider stamps differently.
			_timestamp = CreateTimestamp();
			_name = name;
			_value = value;
			BaseLine = true;
			// Goes through the ValueSource setter, so the context source is also added to
			// ValueFeeds and the pending set.
			this.ValueSource = executionContextValueSource.Value;
		}

		/// <summary>
		/// Name of the property e.g: "Status"
		/// </summary>
		public string Name
		{
			get { return _name; }
			internal set { _name = value; }
		}

		/// <summary>
		/// Value obtained by polling
		/// </summary>
		public object Value
		{
			get { return _value; }
			set
			{
				_value = value;
			}
		}

		/// <summary>
		/// Source of last change from polling, alert, or data processing
		/// </summary>
		internal EntityPropertySource ValueSource
		{
			get { return _propertySource; }
			set
			{
				// ValueFeeds only accumulates: assigning None leaves earlier flags in place.
				ValueFeeds = ValueFeeds | value;
				this._propertySource = value;
				// Pending sources also accumulate until ResetPending clears them.
				_pendingPropertySource |= value;
			}
		}

		internal EntityPropertySource ValueFeeds { get; set; }

        [OnDeserialized]
        internal void OnDeserializedMethod(StreamingContext context)
        {
            // Interning lets many deserialized properties share one string per distinct name.
            _name = _name != null ? string.Intern(_name) : null;  
        }

		/// <summary>
		/// Returns false and touches nothing when the new value equals the current one, so Changed,
		/// timestamp and source stay as they were.
		/// </summary>
		internal bool SetValue(object value, EntityPropertySource valueSource = EntityPropertySource.DataProcessing)
		{
			bool valueChanged = !EqualValue(value);
			if (!valueChanged)
				return false;

			Changed = valueChanged;
			// PreviousValue and CookedValue must be taken before Value is overwritten.
			PreviousValue = Value;
			CookedValue = Value;
			Value = value;
			Timestamp = CreateTimestamp();
			// The new source is ORed in, so earlier sources are kept, e.g. Polling then Alert
			// leaves both flags set.
			ValueSource = ValueSource | valueSource;

			return true;
		}

		public object PreviousValue
		{
			get { return _previousValue; }
			internal set { _previousValue = value; }
		}

		public object CookedValue { get; internal set; }

		/// <summary>
		/// True if no value for the property exists.
		/// </summary>
		public bool BaseLine { get; internal set; }

		/// <summary>
		/// Compares two sequences of enums ignoring order; any cast or null failure yields false
		/// rather than throwing.
		/// </summary>
		private bool CompareAsEnums(object value, object secondCompareValue)
		{
			try
			{
				var firstEnumerable = (value as IEnumerable).Cast<Enum>();
				var secondEnumerable = (secondCompareValue as IEnumerable).Cast<Enum>();

				return firstEnumerable.OrderBy(e => e).SequenceEqual(secondEnumerable.OrderBy(e => e));
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Compares the supplied value with the actual value of the property.
		/// </summary>
		/// <param name="value">Value to compare</param>
		/// <returns>True, if both values are equal.</returns>
		/// <exception cref="ArgumentException">If compared value does not implement <see cref="IComparable"/> </exception>
		public bool EqualValue(Object value)
		{
			//One of them is null
			if (!(value == null && _value == null))
			{
				// Whichever side is non-null drives the comparison, so a null on one side compares
				// against the other's type.
				Object valueToEvaluate = value != null ? value : _value;

				//Complex collection type
				if (!(valueToEvaluate is IComparable) && valueToEvaluate is IEnumerable)
				{
					var valueToEvaluateAsList = valueToEvaluate as IEnumerable<object>;
					// When the incoming value is null this is null, so the collection compare
					// falls to CompareAsEnums, which returns false.
					var valueToCompare = value != null ? _value : value;
					var valueToCompareAsList = valueToCompare as IEnumerable<object>;

					if (valueToCompareAsList != null && valueToEvaluateAsList != null)
					{
						// Order-insensitive: {b,a} equals {a,b}. Elements must be mutually
						// comparable for OrderBy to succeed.
						return valueToEvaluateAsList.OrderBy(e => e).SequenceEqual(valueToCompareAsList.OrderBy(e => e));
					}
					else
					{
						return CompareAsEnums(valueToEvaluate, valueToCompare);
					}
				}

				//Simple value
				IComparable valueAsComparable = valueToEvaluate as IComparable;
				if (valueAsComparable == null)
					throw new ArgumentException(String.Format("Property [{0}] - Value object cannot be used as IComparable", Name), "value");


				// When the incoming value is null the current value is compared against null.
				Object otherValue = value != null ? _value : value;
				if (valueAsComparable.CompareTo(otherValue) == 0)
					return true;

				return false;
			}

			// Both null counts as equal.
			return true;
		}

		/// <summary>
		/// Flag if value has changed because of last polling
		/// </summary>
		public bool Changed { get; internal set; }

		/// <summary>
		/// Flag if property is dirty (was calculated using last polling results of this property, DO NOT POLL please!)
		/// </summary>
		public bool Dirty { get; internal set; }

		/// <summary>
		/// Timestamp of the change :-)
		/// </summary>
		public DateTime Timestamp
		{
			get { return _timestamp; }
			internal set { _timestamp = value; }
		}

		private static DateTime CreateTimestamp()
		{
			return timestampProvider.Value.CreateTimestamp();
		}

		/// <summary>
		/// Allows merge polled entity to another one. 
		/// There is a merge conflict - only one can be updated, so we prefer the newer polled value when overwriting another one.
		/// But not in all cases - e.g. polling newest value, but that value was already overwrite using alert (flow simulator, alerts and Polling was performed simultaneously)
		/// </summary>
		/// <param name="prop">Property from which to merge</param>
		/// <returns>true - if merge is allowed</returns>
		public bool AllowMerge(EntityProperty prop)
		{
			//isn't Property polled meanwhile
			return prop.Timestamp > this.Timestamp && (!ValueSource.HasFlag(EntityPropertySource.DataProcessing) || !NeedResolve);
		}

		/// <summary>
		/// Property requires landscape attribute resolution.
		/// </summary>
		public bool NeedResolve { get { return this.Changed || this.Dirty || this.BaseLine; } }

		/// <summary>
		/// Changed, Dirty flags reset 
		/// </summary>
		internal void ResetPending()
		{
			_pendingPropertySource = EntityPropertySource.None;
			Dirty = false;
		}

		internal void ResetFinishPending()
		{
			// Keeps only the sources that were marked pending since ResetPending.
			ValueSource = ValueSource & _pendingPropertySource;
			if (this.ValueSource == EntityPropertySource.None && !Dirty)
				Reset();
		}

		/// <summary>
		/// Changed, Dirty and BaseLine flags reset
		/// </summary>
		internal void Reset()
		{
			BaseLine = false;
			Changed = false;
			Dirty = false;
			PreviousValue = null;
			// Setting None clears the current source but, through the setter, not ValueFeeds.
			ValueSource = EntityPropertySource.None;
		}

		/// <summary>
		/// Flags are copied after construction, so the constructor's BaseLine and context source
		/// are overwritten by the originals.
		/// </summary>
		internal EntityProperty Clone()
		{
			// Reference values are copied only when ICloneable, and then as deeply as their Clone
			// goes; other references are shared.
			return new EntityProperty(Name, CloneIfNeeded(Value))
			{
				CookedValue = CloneIfNeeded(CookedValue),
				PreviousValue = CloneIfNeeded(PreviousValue),
				Changed = this.Changed,
				Dirty = this.Dirty,
				BaseLine = this.BaseLine,
				Timestamp = this.Timestamp,
				ValueFeeds = this.ValueFeeds,
				ValueSource = this.ValueSource,
			};
		}

		private static object CloneIfNeeded(object value)
		{
			if (value == null)
				return null;

			if (value is ValueType)
				return value;

			var clonable = value as ICloneable;
			if (clonable != null)
				return clonable.Clone();
			return value;
		}

		/// <summary>
		/// Use in a using block so the prior thread source is restored on Dispose.
		/// </summary>
		internal static IDisposable UseContextValueSource(EntityPropertySource sourceValue)
		{
			var lastContext = executionContextValueSource.Value;
			executionContextValueSource.Value = sourceValue;
			return new ReturnContext(lastContext);
		}
	}
}
