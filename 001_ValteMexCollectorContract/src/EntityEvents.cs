using System;
using System.Collections.Generic;
using System.Linq;

namespace ValteMex.Collector.Contract
{
	/// <summary>
	/// Event arguments frod entity changed event
	/// </summary>
	public class EventEntityChangedArgs : EventArgs
	{
		/// <summary>
		/// EventEntityChangedArgs ctor 
		/// </summary>
		/// <param name="entity"></param>
		/// <param name="reason"></param>
		internal EventEntityChangedArgs(Entity entity, string reason, SyncReason synReason)
		{ 
			this.Reason = reason;
			this.Entity = entity;
			this.SyncReason = synReason;
		}

        public SyncReason SyncReason { get; private set; }

		/// <summary>
		/// Reason why entity changed
		/// </summary>
		internal string Reason { get; private set; }

		/// <summary>
		/// Entity that is involved in entity changed event
		/// </summary>
		public Entity Entity { get; private set; }

		/// <summary>
		/// List of changed properties in entity - from this other components are notify about property change.
		/// </summary>
		public Dictionary<string, EntityProperty> ChangeProperties
		{
			get { return _changedProperties; }
		}
		/// <summary>
		/// Created empty per event; handlers fill it, and the getter always returns this same
		/// instance.
		/// </summary>
		private Dictionary<string, EntityProperty> _changedProperties = new Dictionary<string, EntityProperty>();

        internal EntityPropertySource PropertyFeeds { get; set; }
	}

	/// <summary>
	/// Event arguments frod parent entity identifier changing event
	/// </summary>
	internal class EventParentEntityIdentifierChangingArgs : EventArgs
	{
		/// <summary>
		/// EventParentEntityIdentifierChangingArgs event args ctor
		/// </summary>
		/// <param name="entity"></param>
		/// <param name="newParentEntityIdentifier"></param>
		internal EventParentEntityIdentifierChangingArgs(Entity entity, string newParentEntityIdentifier)
		{
			this.Entity = entity;
			this.NewParentEntityIdentifier = newParentEntityIdentifier;
		}

		/// <summary>
		/// New parent entity identifier
		/// </summary>
		public string NewParentEntityIdentifier { get; private set; }

		/// <summary>
		/// Entity that is involved in parent entity identifier changed event
		/// </summary>
		public Entity Entity { get; private set; }
	}

	internal class EntityChangeSet
	{
		public Entity SourceEntity { get; }
		public EventEntityChangedArgs ProviderArgs { get; }
		public EventEntityChangedArgs ProcessingArgs { get; }

		/// <summary>
		/// Change set for one entity, built from either or both event args; at least one must be
		/// present or the constructor throws.
		/// </summary>
		private readonly List<EntityProperty> _publishedProperties = new List<EntityProperty>();
		public EntityChangeSet(Entity source, IEnumerable<EntityProperty> publishProperties, 
			EventEntityChangedArgs providerArgs, EventEntityChangedArgs processingArgs)
		{
			SourceEntity = source ?? throw new ArgumentNullException(nameof(source));
			// The property list is copied, so later changes to the caller's sequence don't alter
			// which properties get reset.
			_publishedProperties = publishProperties?.ToList() ?? throw new ArgumentNullException(nameof(publishProperties));
			ProviderArgs = providerArgs;
			ProcessingArgs = processingArgs;
			if (ProviderArgs == null && ProcessingArgs == null)
			{
				throw new ArgumentNullException("Both providerArgs and processingArgs are null");
			}
		}

		/// <summary>
		/// Narrows each published property's value source to what was marked pending since its last
		/// ResetPending; a property left with no source and not dirty is fully reset.
		/// </summary>
		public void ResetFinishPendingOnChangedProperties()
		{
			foreach (EntityProperty property in _publishedProperties)
			{
				property.ResetFinishPending();
			}
		}

	}
}
