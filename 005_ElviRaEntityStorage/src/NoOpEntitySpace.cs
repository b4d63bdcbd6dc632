/*
 * Implements IEntitySpace as a space that holds nothing. Lookups report absence, creation returns
 * null or default, Delete and Clear do nothing, and Revision stays 0.
 */
using System;
using System.Collections.Generic;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// IEntitySpace implementation that does nothing.
    /// </summary>
    public class NoOpEntitySpace : IEntitySpace
    {
        T IEntitySpace.Get<T>(string id)
        {
            // Unlike EntitySpace, which throws for an unknown id, this returns default(T), which
            // is null for reference types.
            return default(T);
        }

        IEnumerable<T> IEntitySpace.Get<T>()
        {
            return new List<T>();
        }

        IEntity IEntitySpace.New(string entityType, string entityId)
        {
            return null;
        }

        T IEntitySpace.New<T>(string entityId)
        {
            return default(T);
        }

        bool IEntitySpace.Exists(string id)
        {
            return false;
        }

        bool IEntitySpace.Exists<T>(string id)
        {
            return false;
        }

		bool IEntitySpace.Exists<T>() {
			return false;
		}

        void IEntitySpace.Delete(string id)
        {
        }

        void IEntitySpace.Clear()
        {
        }

        IEnumerable<IEntity> IEntitySpace.Entities
        {
            get { return new IEntity[0]; }
        }

        int IEntitySpace.Revision
        {
            get { return 0; }
        }

        /// <summary>
        /// The empty accessors discard every handler, so HasChanged never fires.
        /// </summary>
        event System.EventHandler IEntitySpace.HasChanged
        {
            add { }
            remove { }
        }
    }
}
