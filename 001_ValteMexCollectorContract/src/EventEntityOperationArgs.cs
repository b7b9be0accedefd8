using System;

namespace ValteMex.Collector.Contract
{
	/// <summary>
	/// Event arguments frod entity changed event
	/// </summary>
	public class EventEntityOperationArgs : EventArgs
	{
		/// <summary>
		/// EventEntityOperationArgs ctor 
		/// </summary>
		/// <param name="entity"></param>
		/// <exception cref="ArgumentNullException">entity must not be null</exception>
		public EventEntityOperationArgs(Entity entity)
		{
			// Rejects a null entity here so handlers need no null check.
			if (entity == null)
			{
				throw new ArgumentNullException("entity");
			}

			this.Entity = entity;
		}

		/// <summary>
		/// Entity that is involved in entity changed event
		/// </summary>
		public Entity Entity { get; private set; }
	}
}
