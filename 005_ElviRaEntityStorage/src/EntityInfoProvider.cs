using System;
using System.Reflection;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Base class containing functionality for retrieving entity information
    /// </summary>
    public abstract class EntityInfoProvider
    {
        /// <summary>
        /// Retrieve the entity class name of a given entity property type
        /// </summary>
        protected static string GetPropertyEntityType(PropertyInfo property)
        {
            Type type = property.PropertyType;

            // Collection properties report their element type, so a Vector<ITask> property yields
            // "ITask".
            if (IsVectorType(type))
                return VectorPropertyType(type).Name;

            if (IsIndexType(type))
                return IndexPropertyType(type).Name;

            if (IsEntityType(type))
                return type.Name;

            // Scalar properties of non-entity types are rejected.
            throw new EntityException("Property '" + property.Name + "' does not implement IEntity interface");
        }

        /// <summary>
        /// Check whether a given type inherits from 'IEntity'
        /// </summary>
        /// <param name="type">Type to check</param>
        /// <returns>true if the type inherits from IEntity, varse otherwise</returns>
        protected static bool IsEntityType(Type type)
        {
            Type entityType = typeof(IEntity);
            // IEntity itself counts as an entity type here, unlike the private check in
            // EntitySpace, which looks only at implemented interfaces.
            return type == entityType || type.GetInterface(entityType.Name) != null;
        }

        /// <summary>
        /// Check whether a given type is a 'Vector' type
        /// </summary>
        /// <param name="type">Type to check</param>
        /// <returns>true if the type is a Vector</returns>
        protected static bool IsVectorType(Type type)
        {
            return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Vector<>);
        }

        /// <summary>
        /// Check whether a given type is a Vector or list of entities
        /// </summary>
        /// <param name="type">Type to check</param>
        /// <returns>true if the type is a vector of entities</returns>
        protected static bool IsEntityVectorType(Type type)
        {
            // A Vector can hold primitives; this is true only when its element type is an entity.
            return IsVectorType(type) && IsEntityType(VectorPropertyType(type));
        }

        /// <summary>
        /// Check whether a given type is an 'Index' type
        /// </summary>
        /// <param name="type">Type to check</param>
        /// <returns>true if the type is an Index</returns>
        protected static bool IsIndexType(Type type)
        {
            return type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Index<,>);
        }

        /// <summary>
        /// Determine the type used in a Vector
        /// </summary>
        /// <param name="type">Vector type</param>
        /// <returns>Type of the elements in the collection</returns>
        protected static Type VectorPropertyType(Type type)
        {
            return type.GetGenericArguments()[0];
        }

        /// <summary>
        /// Determine the type used in an Index
        /// </summary>
        /// <param name="type">Index type</param>
        /// <returns>Type of the elements in the collection</returns>
        protected static Type IndexPropertyType(Type type)
        {
            // In Index<,> the first generic argument is the element type and the second is the key
            // type.
            return type.GetGenericArguments()[0];
        }

        /// <summary>
        /// Determine the type used to key in an index
        /// </summary>
        /// <param name="type">Index</param>
        /// <returns>Type of the type used to index</returns>
        protected static Type IndexKeyType(Type type)
        {
            return type.GetGenericArguments()[1];
        }

        /// <summary>
        /// Retrieve the property name that is used to index
        /// </summary>
        /// <param name="property">Index property</param>
        /// <returns>Property Name</returns>
        protected static string IndexKeyPropertyName(PropertyInfo property)
        {
            object[] attrs = property.GetCustomAttributes(typeof(IndexByAttribute), false);
            // Returns null when the property has no IndexBy attribute.
            return attrs.Length > 0 ? ((IndexByAttribute) attrs[0]).PropertyName : null;
        }

        /// <summary>
        /// For particular property, determine the name of the property on the entity
        /// that should be kept in sync (stored as an object in a list)
        /// 
        /// ie, object.Tasks[n].Parent == object
        /// </summary>
        /// <param name="property">Property being mutated</param>
        /// <returns>Name of the entity property to add/remove from</returns>
        protected static string ReciprocalPropertyName(PropertyInfo property)
        {
            object[] attrs = property.GetCustomAttributes(typeof(ReciprocalAttribute), false);
            return attrs.Length > 0 ? ((ReciprocalAttribute)attrs[0]).PropertyName : null;
        }

        /// <summary>
        /// Get the indexed property on the entity that represents a short hand property for an entity
        /// </summary>
        /// <param name="entity">Entity to parse</param>
        /// <param name="index">Index of the property within the short hand</param>
        protected static PropertyInfo GetShortHandProperty(IEntity entity, int index)
        {
            // The attribute is read from EntityType, not from the implementation class, because
            // ShortHandAttribute can only be placed on interfaces.
            object[] attrs = entity.EntityType.GetCustomAttributes(typeof(ShortHandAttribute), false);
            if (attrs.Length > 0)
            {
                ShortHandAttribute attr = (ShortHandAttribute)attrs[0];
                // A negative index is not caught here; the array access below throws
                // IndexOutOfRangeException instead.
                if (index > attr.Properties.Length - 1)
                    throw new ArgumentOutOfRangeException("index");

                string propertyName = attr.Properties[index];
                // Returns null when the named property does not exist on the implementation class.
                return entity.GetType().GetProperty(propertyName);
            }

            throw new EntityException("Entity Type '" + entity.Type + "' does not have a short hand defined");
        }

        /// <summary>
        /// Determine whether a property is marked with the indexable metadata
        /// </summary>
        protected static bool IsIndexable(PropertyInfo property)
        {
            return property.GetCustomAttributes(typeof(IndexableAttribute), false).Length > 0;
        }
    }
}
