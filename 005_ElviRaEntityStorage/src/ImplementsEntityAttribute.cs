using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute of implementation types, to identifier the entity type of the interface
    /// that it is implementing
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class ImplementsEntityAttribute : Attribute
    {
        /// <summary>
        /// The interface type being implemented
        /// </summary>
        public readonly Type ImplementedType;

        /// <summary>
        /// ImplementsEntityAttribute constructor
        /// </summary>
        /// <param name="implementedType">The interface type being implemented</param>
        public ImplementsEntityAttribute(Type implementedType)
        {
            if (implementedType == null)
                throw new ArgumentNullException("implementedType");

			// The attribute must name an interface that strictly extends IEntity; naming IEntity
			// itself is rejected as well.
			if (!implementedType.IsInterface)
				throw new ArgumentException(implementedType.FullName + " is not an interface", "implementedType");

			if( !typeof(IEntity).IsAssignableFrom(implementedType) || implementedType == typeof(IEntity) )
				throw new ArgumentException(implementedType.FullName + " does not derive from IEntity", "implementedType");

            // Because validation happens in the constructor, these errors appear when reflection
            // reads the attribute, not when the assembly is compiled.
            ImplementedType = implementedType;
        }
    }
}
