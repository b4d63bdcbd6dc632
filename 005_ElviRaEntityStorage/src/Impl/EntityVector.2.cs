/*
 * Adds the owning entity to EntityVector, kept in a protected field that subclasses can use
 * alongside the repository.
 */
using System.Collections.Generic;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// List of related entities.
	/// </summary>
	public abstract class EntityVector<EntityType, RelatedType> : EntityVector<RelatedType> 
		where EntityType : IEntity where RelatedType : IEntity
	{
		protected readonly EntityType _thisEntity;

		public EntityVector(EntityType thisEntity, IEntityRepository repository) : base(repository)
		{
			_thisEntity = thisEntity;
		}
	}
}
