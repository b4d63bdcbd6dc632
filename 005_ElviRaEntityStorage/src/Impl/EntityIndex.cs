/*
 * Keyed collection of related entities: storage comes from IndexBase, each mutation notifies the
 * repository, and subclasses hook each entity in and out through Connect and Disconnect.
 */
using System;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// Mapping of a value to a property of another object that is a key field.
	/// </summary>
	public abstract class EntityIndex<RelatedType, KeyType> : IndexBase<KeyType, RelatedType>, Index<RelatedType, KeyType> where RelatedType : IEntity
	{
		private readonly IEntityRepository _repository;

		protected EntityIndex(IEntityRepository repository)
		{
			_repository = repository;
		}

		public RelatedType this[KeyType key]
		{
			get
			{
				return base[key];
			}
		}

		private void ValidateProposedKey(KeyType key)
		{
			if (Contains(key))
				throw new ArgumentException("Key already indexed: " + key);
		}

		protected void AnnounceChanged()
		{
			_repository.EntityChanged();
		}

		/// <summary>
		/// Two-phase key change: Validate throws if the new key is already indexed, before anything
		/// changes; Commit drops the old key and re-adds the sender under the key it now reports.
		/// </summary>
		public void OnKeyChange(object sender, KeyType oldKey, KeyType newKey, ChangePhase phase)
		{
			switch (phase)
			{
				case ChangePhase.Validate:
					ValidateProposedKey(newKey);
					break;
				case ChangePhase.Commit:
					Rekey(oldKey, (RelatedType)sender);
					AnnounceChanged();
					break;
			}
		}

		public void Add(RelatedType value)
		{
			AddRaw(value);
			Connect(value);
			AnnounceChanged();
		}

		public RelatedType Remove(KeyType key)
		{
			// A missing key yields default, so only a found entity is disconnected; the raw
			// removal and announcement still happen.
			RelatedType value = this[key];
			if (value != null)
				Disconnect(value);
			RemoveRaw(key);
			AnnounceChanged();

			return value;
		}

		public void Clear()
		{
			foreach (RelatedType value in this)
				Disconnect(value);

			base.Clear();

			AnnounceChanged();
		}

		protected abstract void Connect(RelatedType value);

		protected abstract void Disconnect(RelatedType value);
	}
}
