/*
 * Abstract event arguments carrying an alert definition, entity, property, optional trigger and
 * reset times, message and node name, all set only by subclasses through protected setters.
 */
using System;

namespace ValteMex.Collector.Contract
{
	public abstract class EventFireAlertActionBase : EventArgs
	{
		protected EventFireAlertActionBase()
		{
		}

		/// <summary>
		/// Each subclass defines how macros in the template are expanded.
		/// </summary>
		public abstract string ParseMacros(string template);

		public IAlertDefinition AlertDefinition { get; protected set; }

		public Entity Entity { get; protected set; }

		public EntityProperty Property { get; protected set; }

		public DateTime? TriggerTimestamp { get; protected set; }

		public DateTime? ResetTimestamp { get; protected set; }

		public string EventMessage { get; protected set; }

		public string NetworkNodeName { get; protected set; }

		public abstract string CurrentValue { get; }
	}
}
