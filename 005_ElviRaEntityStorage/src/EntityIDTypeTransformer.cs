/*
 * Maps string IDs to entities by looking them up in the entity space, and entities back to their
 * ID.
 */
using System;

namespace ElviRa.EntityStorage
{
	public class EntityIDTypeTransformer<T> : IReversibleVectorTransformer<String, T> where T : IEntity
	{
		private IEntitySpace _space;

		public EntityIDTypeTransformer(IEntitySpace space)
		{
			_space = space;
		}

		public T Transform(string id)
		{
			return _space.Get<T>(id);
		}

		public string Transform(T entity)
		{
			return entity.ID;
		}
	}
}
