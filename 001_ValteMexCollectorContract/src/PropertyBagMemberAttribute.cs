using System;    
    
namespace ValteMex.Collector.Contract
{
    /// <summary>
    /// May appear several times on one class, each naming a type to register; subclasses do not
    /// inherit it.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = true)]
    public sealed class PropertyBagMemberAttribute : Attribute
    {
        private readonly Type type;

        /// <summary>
        /// Initializes a new instance of the <see cref="PropertyBagMemberAttribute"/> class.
        /// </summary>
        public PropertyBagMemberAttribute() : this (null) { }

        /// <summary>
        /// Initializes a new instance of the <see cref="PropertyBagMemberAttribute"/> class.
        /// </summary>
        /// <param name="type">Type of the properties bag associated with this.</param>
        public PropertyBagMemberAttribute(Type type)
        {
            // Null means the decorated class itself is registered.
            this.type = type;
        }

        /// <summary>
        /// Gets the type of the property bag.
        /// </summary>
        /// <value>
        /// The type of the property bag.
        /// </value>
        public Type Type
        {
            get { return this.type; }
        }
    }
}
