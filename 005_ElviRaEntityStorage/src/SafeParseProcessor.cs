using System;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Parser that ignores unknown entities, and gracefully handles missing
    /// entities that are referenced.
    /// </summary>
    public class SafeParseProcessor : ParseProcessor
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="typeMap">Mapping of interfaces to classes implementing those interfaces</param>
        /// <param name="entitySpace">EntityContainer instance into which
        /// EntityStorage will read/write the data being processed.  </param>
        /// <param name="typeConverter">Converter for property values</param>
        public SafeParseProcessor(IImplementationMap typeMap, IEntitySpace entitySpace, ITypeConverter typeConverter) 
            : base( typeMap, entitySpace, typeConverter ) {}

        /// <summary>
        /// Called when an entity of the specified type is discovered in the data
        /// </summary>
        /// <param name="entityID">Identifier of the entity</param>
        /// <param name="entityType">Type of the entity</param>
        /// <returns>Reference to the new entity, or null if the entity could not be persisted for any reason</returns>
        protected override object InternalNewEntity(string entityID, string entityType)
        {
            try
            {
                return base.InternalNewEntity(entityID, entityType);
            }
            catch (UnknownEntityTypeException)
            {
                // An unknown entity type yields a null reference; later calls made with that null,
                // as owner or as value, are ignored by the overrides below.
                return null;
            }
        }

        /// <summary>
        /// Called when an entity of the specified type is discovered in the data
        /// </summary>
        /// <param name="entityRef">Entity ref of the entity containing the new entity</param>
        /// <param name="propertyName">Property name being parsed</param>
        /// <param name="entityID">Identifier of the entity</param>
        /// <returns>Reference to the new entity, or null if the entity could not be persisted for any reason</returns>
        protected override object InternalNewEntity(object entityRef, string propertyName, string entityID)
        {
            // A null owner means its creation was skipped, so the child is skipped too.
            if( entityRef != null )
            {
                try
                {
                    return base.InternalNewEntity(entityRef, propertyName, entityID);
                }
                catch (UnknownPropertyException)
                {
                }
            }

            return null;
        }

        /// <summary>
        /// Called when a new property value is detected in the reader and needs to be set
        /// </summary>
        /// <param name="entityRef">Entity ref of the entity containing the new entity</param>
        /// <param name="propertyName">Property name being parsed</param>
        /// <param name="propertyValue">Value parsed</param>
        protected override void InternalSetProperty(object entityRef, string propertyName, object propertyValue)
        {
            if (entityRef != null && propertyValue != null)
            {
                try
                {
                    base.InternalSetProperty(entityRef, propertyName, propertyValue);
                }
                catch (UnknownPropertyException) {}
            }
        }

        /// <summary>
        /// Called when a reference is discovered that needs to be added to a list within the entity space
        /// </summary>
        /// <param name="entityRef">Reference to the entity being modified</param>
        /// <param name="propertyName">Name of the property being modified</param>
        /// <param name="listValue">Value for the entity being parsed</param>
        protected override void InternalAddValue(object entityRef, string propertyName, object listValue)
        {
            if( entityRef != null && listValue != null )
            {
                try
                {
                    base.InternalAddValue(entityRef, propertyName, listValue);
                }
                catch (UnknownPropertyException){}
            }
        }

        /// <summary>
        /// Called when reference to attempt to add to a list is discovered, but only at the end of
        /// the parsing cycle
        /// </summary>
        /// <param name="entity">Reference to the entity to modify</param>
        /// <param name="propertyInfo">Property info of the property to modify</param>
        /// <param name="listValue">Value for the entity being parsed</param>
        protected override void InternalDeferAdd(IEntity entity, System.Reflection.PropertyInfo propertyInfo, object listValue)
        {
            try
            {
                // Runs at Close; a reference to a missing entity throws EntityException and is
                // dropped, so the list simply lacks that element.
                base.InternalDeferAdd(entity, propertyInfo, listValue);
            }
            catch (EntityException){}
        }
    }
}
