/*
 * Base for entity classes: it keeps the entity's ID and the repository it belongs to, and reports
 * changes to that repository. Type and EntityType describe the implemented entity type E, not the
 * concrete class.
 */
using System;
using System.ComponentModel;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// Base class for all entity type implementations.
	/// </summary>
	public abstract class EntityImpl<E> : IEntity where E : IEntity
	{
		private readonly IEntityRepository _repository;

		private readonly String _id;

		protected EntityImpl(String id, IEntityRepository repository)
		{
			_id = id;
			_repository = repository;
		}

		protected void AnnounceChanged()
		{
			_repository.EntityChanged();
		}

		[Category("Identity")]
		[Description("Name of the implemented entity type")]
		public String Type => typeof(E).Name;

		[Category("Identity")]
		[Description("System.Type of the implemented entity type")]
		public Type EntityType => typeof(E);

		[Category("Identity")]
		[Description("Unique ID of this entity in an entity space")]
		public String ID => _id;

		/// <summary>
		/// With E named IPerson and ID "p1" this returns "IPerson p1".
		/// </summary>
		public sealed override String ToString()
		{
			return Type + " " + ID;
		}
	}
}
