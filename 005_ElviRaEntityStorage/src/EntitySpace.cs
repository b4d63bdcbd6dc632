using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Sytem of Entity pools.  Responsible for the creation, retrieval and mutation
    /// of Entities.  Each Entity get assigned an entityID which is guaranteed unique
    /// within the EntitySpace.
    /// </summary>
    public class EntitySpace : IEntitySpace, IEntityRepository
    {
        /// <summary>
        /// Keyed by entity ID; Add on this dictionary is what rejects a duplicate ID.
        /// </summary>
        private IDictionary<string, IEntity> _map = new Dictionary<string, IEntity>();
        /// <summary>
        /// Each entity is listed here once under every entity interface it implements, so a typed
        /// lookup needs no scan of the whole map.
        /// </summary>
        private IDictionary<Type, IList<IEntity>> _index = new Dictionary<Type, IList<IEntity>>();
        private Timer _timer;
        private IImplementationMap _typeMap;
        /// <summary>
        /// Incremented on every create, delete, clear and entity change; a serializer compares it
        /// before and after each entity to detect concurrent edits.
        /// </summary>
        private int _revision;

        /// <summary>
        /// The notice is raised once, this many milliseconds after the last change, because each
        /// change restarts the timer.
        /// </summary>
        private const int _changeNotificationDelay = 10000; // 10 seconds

        /// <summary>
        /// Constructor.  Specifiy the implementation type map
        /// </summary>
        /// <param name="typeMap"></param>
        public EntitySpace(IImplementationMap typeMap)
        {
            _typeMap = typeMap;
        }

        /// <summary>
        /// Enumerator the entities in the EntitySpace
        /// </summary>
        IEnumerable<IEntity> IEntitySpace.Entities
        {
            // This returns the live value collection, so a store change during enumeration makes
            // the dictionary enumerator throw InvalidOperationException.
            get { return _map.Values; }
        }

        int IEntitySpace.Revision
        {
            get { return _revision; }
        }

        /// <summary>
        /// Retrieve a strongly typed through entity from the EntitySpace with entityID as its identifier
        /// </summary>
        /// <typeparam name="T">Type of entity, being a class implementing the entity interface</typeparam>
        /// <param name="id">Identifier of entity to be retreived</param>
        /// <returns>Entity object with entityID as its identifier</returns>
        T IEntitySpace.Get<T>(string id)
        {
            IEntity result = RetrieveEntity( id );
            if (result == null)
                throw new EntityException("Invalid id '" + id + "'");

            if (!(result is T))
                throw new EntityException("Entity id '" + id + "' cannot be converted to type '" + typeof(T).Name + "'");

            return (T)result;
        }


        /// <summary>
        /// Retrieve a particular type of entity in the EntitySpace.
        /// </summary>
        /// <typeparam name="T">Type of entities to return, being a class implementing the entity interface</typeparam>
        /// <returns>Enumerator for all objects derived from T contained within EntitySpace</returns>
        IEnumerable<T> IEntitySpace.Get<T>()
        {
            Type type = typeof(T);
            IList<IEntity> list;
            // When no entity of that type has ever been stored, an empty list is returned instead
            // of null.
            if (!_index.TryGetValue(type, out list))
                return new List<T>();

            // Wraps the live index list without copying it, so later adds and removes show up
            // through this enumerable.
            return new TransformEnumerable<IEntity, T>(list, new CastTransformer<IEntity, T>());
        }
		
        bool IEntitySpace.Exists<T>()
        {
            IList<IEntity> list;
            if (!_index.TryGetValue(typeof(T), out list))
                list = new List<IEntity>();

            return list.Count > 0;
        }

        /// <summary>
        /// Create a new Entity in EntitySpace
        /// </summary>
        /// <param name="entityType">Type                      Name of instance of class implementing the desired entity interface</param>
        /// <param name="entityId">Identifier to assign to the new Entity</param>
        /// <returns>New Entity in EntitySpace</returns>
        IEntity IEntitySpace.New(string entityType, string entityId)
        {
            IEntity result = Create(entityType, entityId);
            Commit(result);
            return result;
        }

        private IEntity Create(string entityType, string entityId )
        {
            Type type = GetImplementationType(entityType);
            CheckValidEntityType(type);
            // A null or empty ID is replaced by a new GUID in "N" form, which is 32 hex digits
            // with no dashes.
            if (string.IsNullOrEmpty(entityId))
                entityId = Guid.NewGuid().ToString("N");

            // The implementation type must have a (string, IEntityRepository) constructor;
            // CheckValidEntityType confirms it exists before this call.
            return (IEntity)Activator.CreateInstance(type, new object[] { entityId, this });
        }

        private void Commit( IEntity entity )
        {
            // Stored before the revision is bumped, so a duplicate ID throws and leaves the
            // revision unchanged.
            StoreEntity( entity );
            ++_revision;
        }

        /// <summary>
        /// Create a new Entity in EntitySpace
        /// </summary>
        /// <typeparam name="T">Classname of instance of class implementing the desired entity interface</typeparam>
        /// <param name="entityId">Identifier to assign to the new Entity</param>
        /// <returns>New Entity in EntitySpace</returns>
        T IEntitySpace.New<T>(string entityId)
        {
            // The interface's short name is the key into the implementation map, so T must be the
            // marked entity interface and not the class.
            return (T)((IEntitySpace)this).New(typeof(T).Name, entityId);
        }

        private Type GetImplementationType(string entityType)
        {
            return _typeMap.GetImplementation(entityType);
        }

        /// <summary>Function for checking existense of entity object with particular class name.</summary>
        /// <param name="id">Entity object id</param>
        /// <returns>Indicates whether Entity with entityID exists in EntitySpace</returns>
        bool IEntitySpace.Exists(string id) {
            return ((IEntitySpace)this).Exists<IEntity>(id);
        }
	

        /// <summary>Function for checking existense of derived class object with particular base class name.</summary>
        /// <typeparam name="T">Classname to check.</typeparam>
        /// <param name="id">id of entity to check</param> 
        bool IEntitySpace.Exists<T>( string id )
        {
            if (!string.IsNullOrEmpty(id))
            {
                IEntity entity = RetrieveEntity( id );
                if ( entity != null )
                    return entity is T;
            }

            return false;
        }

        /// <summary>
        /// Delete the Entity in EntitySpace with the specified entityID
        /// </summary>
        /// <param name="id">Identifier of Entity to delete</param>
        void IEntitySpace.Delete(string id)
        {
            if (!string.IsNullOrEmpty(id))
            {
                RemoveEntity(id);
                // The revision is bumped even when no entity has that ID.
                ++_revision;
            }
        }

        /// <summary>
        /// Delete all Entities from EntitySpace.
        /// </summary>
        void IEntitySpace.Clear()
        {
            RemoveEntities();
            ++_revision;
        }

        void IEntityRepository.EntityChanged()
        {
            ++_revision;
            DelayedChangeNotification();
        }

        private void DelayedChangeNotification()
        {
            // With no subscribers no timer is created, so changes made before anyone subscribes
            // never raise a notice.
            if (HasChanged == null)
                return;

            if (_timer == null)
                _timer = new Timer(new TimerCallback(RaiseChangeNotification));

            // A period of 0 makes the timer fire once; calling Change again before it fires pushes
            // the notice back the full delay.
            _timer.Change(_changeNotificationDelay, 0);
        }

        private void RaiseChangeNotification(object state)
        {
            // Runs on a thread-pool thread, so handlers are not called on the thread that made the
            // change.
            if (HasChanged != null)
                HasChanged( this, EventArgs.Empty );
        }

        /// <summary>
        /// Identifies that the EntitySpace has changed
        /// </summary>
        public event EventHandler HasChanged;

        private static void CheckValidEntityType(Type type)
        {
            if (!IsEntityType(type))
                throw new EntityException(type.Name + " does not implement " + typeof(IEntity).Name);

            if (type.GetConstructor(new Type[] { typeof( string ), typeof( IEntityRepository ) }) == null)
                throw new EntityException(type.Name + " does not have a constructor that takes a string");
        }

        private static bool IsEntityType(Type type)
        {
            // The match is by interface name only, so an unrelated interface that happens to be
            // called IEntity would also pass.
            return type.GetInterface(typeof(IEntity).Name) != null;
        }

        // Keep a map of all the entities to check for duplicate entityIDs (on add)
        private void StoreEntity(IEntity entity)
        {
            try
            {
                lock (_map)
                    _map.Add(entity.ID, entity);
            }
            catch (ArgumentException ex)
            {
                // The dictionary throws ArgumentException on a duplicate key; this turns it into
                // an EntityException, and the index is left untouched.
                throw new EntityException("Entity with entityID '" + entity.ID + "' already defined", ex);
            }

            // Store the entity in an index, based on its type.  Once a type is fetched, it
            // will be cached, so it is found fairly quickly
            foreach (Type type in GetEntityTypes(entity))
            {
                IList<IEntity> list;
                if (!_index.TryGetValue(type, out list))
                    _index[type] = list = new List<IEntity>();

                list.Add(entity);
            }
        }

        /// <summary>
        /// Retrieve a list of entity implemented types represented by the
        /// entity passed in.  They are the types that will return 'true'
        /// for 'entity is X'
        /// </summary>
        /// <param name="entity">Entity to check</param>
        /// <returns>Types that the entity implements</returns>
        private static IEnumerable<Type> GetEntityTypes(IEntity entity)
        {
            IList<Type> result = new List<Type>();

            // Only interfaces that themselves extend IEntity are indexed; IEntity itself is not
            // one of them, so Get<IEntity>() finds no index list.
            foreach (Type type in entity.GetType().GetInterfaces())
                if (IsEntityType(type))
                    result.Add(type);

            return result;
        }

        /// <summary>
        /// Delete single entity defined by Entity ID
        /// </summary>
        /// <param name="id">Identifier of Entity to delete</param>
        private void RemoveEntity(string id)
        {
            IEntity entity;
            // Deleting an unknown ID does nothing.
            if (_map.TryGetValue(id, out entity))
            {
                foreach (Type type in GetEntityTypes(entity))
                {
                    IList<IEntity> list;
                    if (_index.TryGetValue(type, out list))
                        list.Remove(entity);
                }

                lock (_map)
                    _map.Remove(id);
            }
        }

        /// <summary>
        /// Delete all Entities
        /// </summary>
        private void RemoveEntities()
        {
            lock (_map)
                _map.Clear();

            // Clearing the index drops every per-type list; later stores create fresh ones.
            _index.Clear();
        }

        /// <summary>
        /// Retrieve entity requested by ID
        /// </summary>
        /// <param name="id">Entity ID</param>
        /// <returns>Entity requested by ID</returns>
        private IEntity RetrieveEntity(string id)
        {
            IEntity result;
            _map.TryGetValue(id, out result);
            return result;
        }

        T IEntityRepository.Create<T>()
        {
            // Builds the entity without storing it; it enters the space only when Commit is
            // called.
            return (T)Create(typeof(T).Name, null);
        }

        void IEntityRepository.Commit(IEntity value)
        {
            Commit(value);
        }

        void IEntityRepository.Rollback(IEntity value)
        {
        }
    }
}
