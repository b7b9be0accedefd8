using System;

namespace ValteMex.Collector.Contract
{
    public class MissingEntityException : CollectorException
    {
        /// <summary>
        ///  Creates an instance of <see cref="MissingEntityException"/>
        /// </summary>
        public MissingEntityException() : base("Entity is missing")
        {
        }

		/// <summary>
		/// Constructor with Entity ID
		/// </summary>
		/// <param name="entityIdentifier">The ID of the entity</param>
	    public MissingEntityException(string entityIdentifier) : base(String.Format("Entity {0} is missing", entityIdentifier))
	    {
		    // A null identifier still builds a message, with an empty gap where the ID goes.
		    EntityIdentifier = entityIdentifier;
	    }

		/// <summary>
		/// Gets the entity ID
		/// </summary>
		public string EntityIdentifier { get; private set; }
    }
}
