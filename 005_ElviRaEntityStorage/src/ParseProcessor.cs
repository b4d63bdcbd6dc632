using System;
using System.Collections.Generic;
using System.Reflection;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Standard entity processor.  Entity exceptions will be thrown in error conditions
    /// while parsing.
    /// </summary>
    public class ParseProcessor : BaseProcessor, IParseProcessor
    {
        // Entity container to use to manipulate entities
        private IEntitySpace _entitySpace;

        // Delegate instance that is used to close all outstanding
        // property element parses.  This can't be done on the Feed because
        // it requires that all data be parsed first.
        private delegate void ProcessDelegate();
        /// <summary>
        /// Run in the order they were queued when Close is called; entity references need every
        /// entity to exist first, because the feed can refer forward.
        /// </summary>
        private IList<ProcessDelegate> _steps = new List<ProcessDelegate>();

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="typeMap">Mapping of interfaces to implementations</param>
        /// <param name="entitySpace">EntityContainer instance into which
        /// EntityStorage will read/write the data being processed.  </param>
        /// <param name="typeConverter">Converter for property values</param>
        public ParseProcessor( IImplementationMap typeMap, IEntitySpace entitySpace, ITypeConverter typeConverter ) 
            : base( typeMap, typeConverter )
        {
            _entitySpace = entitySpace;
        }

        object IParseProcessor.NewEntity(string entityType, string entityID)
        {
            // The interface passes (type, id) and the internal method takes (id, type); keep this
            // swap if either signature changes.
            return InternalNewEntity(entityID, entityType);
        }

        /// <summary>
        /// Implementation to create a new entity.
        /// </summary>
        /// <param name="entityType">Entity Type</param>
        /// <param name="entityID">ID for associated entity</param>
        /// <returns>Reference to the new entity</returns>
        protected virtual object InternalNewEntity(string entityID, string entityType)
        {
            if (String.IsNullOrEmpty(entityType))
                throw new ArgumentNullException("entityType");

            // Checked ahead of time so the error text does not depend on the store's own duplicate
            // handling.
            if (_entitySpace.Exists(entityID))
                throw new EntityException("Entity with entityID '" + entityID + "' already defined");

            IEntity result = _entitySpace.New(entityType, entityID);
            // Callers get the ID string, not the entity; that string is the entityRef every other
            // method expects.
            return result.ID;
        }

        object IParseProcessor.NewEntity( object entityRef, string propertyName, string entityId )
        {
            return InternalNewEntity(entityRef, propertyName, entityId);
        }

        /// <summary>
        /// Implementation to create a new entity.
        /// </summary>
        /// <param name="entityRef">Container 'owning' the new entity</param>
        /// <param name="propertyName">The ownw container in which to store the entity</param>
        /// <param name="entityID">ID for associated entity</param>
        /// <returns>Reference to the new entity</returns>
        protected virtual object InternalNewEntity(object entityRef, string propertyName, string entityID)
        {
            CheckEntityRef(entityRef, "entityRef");

            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException("propertyName");

            IEntity owningEntity = CheckRetrieveEntity((string)entityRef);

            PropertyInfo property = owningEntity.GetType().GetProperty(propertyName);
            if (property == null)
                throw new UnknownPropertyException(propertyName);

            string entityType = GetPropertyEntityType(property);
            CheckValidEntityType(GetImplementationType(entityType));
            // Dispatches through the interface, so an override in a subclass handles the created
            // child too.
            return ((IParseProcessor)this).NewEntity(entityType, entityID);
        }

        /// <summary>
        /// Set a property for a given entity
        /// </summary>
        /// <param name="entityRef">Reference to entity being manipulated</param>
        /// <param name="propertyName">Name of the entity being changed</param>
        /// <param name="propertyValue">The new value of the property.  Property
        /// will be converted based on the type of the property being set</param>
        void IParseProcessor.SetProperty(object entityRef, string propertyName, object propertyValue)
        {
            InternalSetProperty(entityRef, propertyName, propertyValue);
        }

        /// <summary>
        /// The implementation of setting a property.
        /// </summary>
        /// <param name="entityRef">Reference to entity being manipulated</param>
        /// <param name="propertyName">Name of the entity being changed</param>
        /// <param name="propertyValue">The new value of the property.  Property
        /// will be converted based on the type of the property being set</param>
        protected virtual void InternalSetProperty(object entityRef, string propertyName, object propertyValue)
        {
            CheckEntityRef(entityRef, "entityRef");

            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException("propertyName");

            IEntity entity = CheckRetrieveEntity((string)entityRef);

            PropertyInfo property = entity.GetType().GetProperty(propertyName);
            if (property == null)
                throw new UnknownPropertyException(propertyName);

            if (!property.CanWrite)
                throw new EntityException("Property '" + property.Name + "' is not writable");

            // A value that refers to another entity may point to one not yet parsed, so it is
            // resolved only at Close.
            if (IsEntityType(property.PropertyType))
                DeferSet(entity, property, propertyValue);
            else
                property.SetValue(entity, CoerceFromString((string) propertyValue, property.PropertyType), null);
        }

        // Set the property of the entity to the reference of an entity whose ID
        // is 'propertyValue'.  This needs to be deferred until all entities are
        // parsed, so they are queued and parsed after the parsing is complete
        private void DeferSet(IEntity entity, PropertyInfo propertyInfo, object propertyValue)
        {
            // The closure captures the entity, the property and the value; an unresolvable ID
            // throws only when Close runs.
            _steps.Add( delegate
                        {
                            CheckEntityRef(propertyValue, "propertyValue");
                            IEntity target = CheckRetrieveEntity((string) propertyValue);
                            propertyInfo.SetValue( entity, target, null );
                        });
        }

        void IParseProcessor.AddValue(object entityRef, string propertyName, object listValue)
        {
            InternalAddValue(entityRef, propertyName, listValue);
        }

        /// <summary>
        /// Implementation for adding an entity reference to a 'list'
        /// property on an entity.  Valid datatypes are Vector and Index.
        /// 
        /// Entity and primitive types are allow as a type of value in the Vector.  
        /// Only entities are allowed in an Index
        /// </summary>
        /// <param name="entityRef">Reference to the entity to mutate</param>
        /// <param name="propertyName">Name of the 'list' object on the entity to mutate</param>
        /// <param name="listValue">Value to add to the list.</param>
        protected virtual void InternalAddValue(object entityRef, string propertyName, object listValue)
        {
            CheckEntityRef(entityRef, "entityRef");
            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException("propertyName");

            IEntity entity = CheckRetrieveEntity((string) entityRef);
            PropertyInfo property = entity.GetType().GetProperty(propertyName);
            if (property == null)
                throw new UnknownPropertyException(propertyName);

            Type propertyType = property.PropertyType;
            if (IsVectorType(propertyType))
            {
                Type contentsType = VectorPropertyType(propertyType);
                // Entity elements are deferred so they can refer forward; primitive elements are
                // converted and added right away.
                if (IsEntityType(contentsType))
                {
                    DeferAdd(entity, property, listValue);
                    return;
                }

                object listObject = property.GetValue(entity, null);
                // Resolved as Add(contentsType) on the closed generic type, so it matches the
                // element type exactly.
                MethodInfo method = propertyType.GetMethod("Add", new Type[] { contentsType });
                method.Invoke(listObject, new object[] { CoerceFromString((string)listValue, contentsType) });
            }
            else if (IsIndexType(propertyType))
            {
                DeferAdd(entity, property, listValue);
            }
            else
            {
                throw new EntityException("Property '" + property.Name + "' does not implement an Vector or Index");
            }
        }

        // Defer adding the entityID reference to the list.  Iteration over the
        // list could get thrown off if Add() is called while parsing
        private void DeferAdd(IEntity entity, PropertyInfo propertyInfo, object listValue)
        {
            _steps.Add(delegate
                        {
                            InternalDeferAdd(entity, propertyInfo, listValue);
                        });
        }

        /// <summary>
        /// Add the entity referenced by listValue to the list property of the owning entity.
        /// </summary>
        /// <param name="entity">Owning entity</param>
        /// <param name="propertyInfo">List property of the owning entity</param>
        /// <param name="listValue">Reference to the entity to add</param>
        protected virtual void InternalDeferAdd(IEntity entity, PropertyInfo propertyInfo, object listValue)
        {
            Type propertyType = propertyInfo.PropertyType;

            CheckEntityRef(listValue, "listValue");
            IEntity value = CheckRetrieveEntity((string)listValue);

            // This reads generic argument 0, which is the element type for both Vector and Index.
            Type contentsType = IndexPropertyType(propertyType);
            object listObject = propertyInfo.GetValue(entity, null);
            MethodInfo method = propertyType.GetMethod("Add", new Type[] { contentsType });

            method.Invoke(listObject, new object[] { value });
        }

        /// <summary>
        /// Retrieve the absolute property name of a short hand value set.
        /// </summary>
        /// <param name="entityRef">Owning entity</param>
        /// <param name="index">Index of the element to retrieve</param>
        /// <returns>Name of the property element being indexed</returns>
        string IParseProcessor.GetPropertyName(object entityRef, int index)
        {
            CheckEntityRef(entityRef, "entityRef");

            IEntity entity = CheckRetrieveEntity((string)entityRef);
            return GetShortHandProperty(entity, index).Name;
        }

        /// <summary>
        /// Called when the parsing is finished, so any actions that
        /// are now possible due to the parsing completion can be done
        /// </summary>
        void IParseProcessor.Close()
        {
            // Steps are not removed afterwards, so calling Close twice runs every step again.
            foreach (ProcessDelegate xaction in _steps)
                xaction();
        }

        private IEntity CheckRetrieveEntity(string id)
        {
            // Get throws on an unknown ID, so the null check is reached only when an IEntitySpace
            // such as the no-op one returns null.
            IEntity entity = _entitySpace.Get<IEntity>(id);
            if (entity == null)
                throw new EntityException("Invalid id '" + id + "'");

            return entity;
        }
    }
}
