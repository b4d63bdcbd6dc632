using System;
using System.Reflection;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Shared processor functionality.
    /// </summary>
    public abstract class BaseProcessor : EntityInfoProvider
    {
        /// <summary>
        /// Container for the implementation types of entities.
        /// </summary>
        protected readonly IImplementationMap TypeMap;

        /// <summary>
        /// Converter to translate a string to and from another type
        /// </summary>
        protected readonly ITypeConverter TypeConverter;

        /// <summary>
        /// Constructor.  Requires the implementations of the entities and base type converter.
        /// </summary>
        /// <param name="typeMap">Implementations of the entities and base type converter.</param>
        /// <param name="typeConverter">Type consumed on input to each method, except new entity</param>
        public BaseProcessor( IImplementationMap typeMap, ITypeConverter typeConverter )
        {
            TypeMap = typeMap;
            TypeConverter = typeConverter;
        }

        /// <summary>
        /// Helper method to convert a string to a given type
        /// </summary>
        /// <param name="input">String representation of the value being converted</param>
        /// <param name="toType">The type to which to convert</param>
        /// <returns>Instance of 'input' converted to toType</returns>
        protected object CoerceFromString(string input, Type toType)
        {
            return TypeConverter.FromString( input, toType );
        }

        /// <summary>
        /// Helper method to convert any type to a string
        /// </summary>
        /// <param name="input">Value to convert</param>
        /// <returns>String representation of the passed in element</returns>
        protected string CoerceToString(object input)
        {
            return TypeConverter.ToString( input );
        }

        /// <summary>
        /// Helper method to check that an entity ref is valid
        /// </summary>
        /// <param name="entityRef">Reference to check</param>
        /// <param name="name">Name of the ref to use in the exception message</param>
        protected static void CheckEntityRef(object entityRef, string name)
        {
            if (entityRef == null)
                throw new ArgumentNullException(name);

            // Only a non-empty string counts as an entity reference.
            if (entityRef.GetType() != typeof(string))
                throw new ArgumentException(name + " was not of the correct type");

            // An empty string is reported as a missing argument, the same as null.
            if (String.IsNullOrEmpty((string)entityRef))
                throw new ArgumentNullException(name);
        }

        /// <summary>
        /// Check whether an type is an EntityType and implements the correct constructor
        /// </summary>
        /// <param name="type">Type to check</param>
        /// <exception cref="EntityException">Throw if the type passed in is not an entity</exception>
        protected static void CheckValidEntityType( Type type )
        {
            // Duplicates the check in EntitySpace, but this IsEntityType also accepts IEntity
            // itself.
            if (!IsEntityType(type))
                throw new EntityException(type.Name + " does not implement " + typeof(IEntity).Name);

            if (type.GetConstructor(new Type[] { typeof(string), typeof(IEntityRepository) }) == null)
                throw new EntityException(type.Name + " does not have a constructor that takes a string");
        }

        /// <summary>
        /// Helper method to retrieve the implementation type of a given class, by name.  Throws
        /// a system.applicationException to more properly identify that the entityType being
        /// passed in is invalid, versus someother exception that may occur downstream
        /// </summary>
        /// <param name="entityType">Entity Type to look up implementation</param>
        /// <returns>Implementation Type of the given entity</returns>        
        /// <exception cref="System.ApplicationException">Thrown when they EntityType passed in
        /// is not correct</exception>
        protected Type GetImplementationType(string entityType)
        {
            try
            {
                return TypeMap.GetImplementation(entityType);
            }
            catch (ApplicationException ex)
            {
                // Catches ApplicationException, which includes UnknownEntityTypeException, and
                // rewraps it; a caller that catches the specific type no longer matches after this
                // wrapping.
                throw new ApplicationException("Invalid entityType '" + entityType + "'", ex);
            }
        }
    }
}
