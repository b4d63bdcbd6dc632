namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// Mapping of a value to a property of another object that is a key field.
	/// </summary>
	public abstract class EntityIndex<EntityType, RelatedType, KeyType> : EntityIndex<RelatedType, KeyType> 
		where EntityType : IEntity where RelatedType : IEntity
	{
		protected readonly EntityType _thisEntity;

		public EntityIndex(EntityType thisEntity, IEntityRepository repository) : base(repository)
		{
			_thisEntity = thisEntity;
		}
	}
}
