/*
 * List of related entities that holds each entity at most once, calls Connect when an entity joins
 * and Disconnect when one leaves, and notifies the repository after changes. Writing an entity
 * already in the list moves it rather than duplicating it.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// List of related entities.
	/// </summary>
	public abstract class EntityVector<RelatedType> : List<RelatedType>, Vector<RelatedType> where RelatedType : IEntity
	{
		private readonly IEntityRepository _repository;

		protected EntityVector(IEntityRepository repository)
		{
			_repository = repository;
		}

		protected void AnnounceChanged()
		{
			_repository.EntityChanged();
		}

		protected abstract void Connect(RelatedType value);

		protected abstract void Disconnect(RelatedType value);

		public new RelatedType this[int index]
		{
			get
			{
				return base[index];
			}

			set
			{
				// Index may equal Count to append; writing null removes the item at index.
				if (index < 0 || index > Count) throw new ArgumentOutOfRangeException(nameof(index), index, "Must be in the range [0..Count]");

				if (value == null)
				{
					// Remove.
					Disconnect(base[index]);
					RemoveAt(index);
				}
				else
				{
					int existingValueIndex = IndexOf(value);
					if (existingValueIndex == index) return;
					if (index == Count)
					{
						// Append.
						base.Add(value);
					}
					else
					{
						// Replace.
						Disconnect(base[index]);
						base[index] = value;
					}
					// A new entity is connected; an entity already present loses its old slot, so
					// it moves: for [a,b,c], setting [3] = a appends then removes slot 0, leaving
					// [b,c,a].
					if (existingValueIndex < 0)
						Connect(value);
					else
						RemoveAt(existingValueIndex);
				}

				AnnounceChanged();
			}
		}

		public new void Insert(int index, RelatedType value)
		{
			if (value == null) throw new ArgumentNullException(nameof(value));
			int existingValueIndex = IndexOf(value);
			// An item already at index, or right before it, would end where it is, so nothing
			// changes and nothing is announced.
			if (existingValueIndex == index || existingValueIndex == index - 1) return;
			if (existingValueIndex >= 0)
			{
				RemoveAt(existingValueIndex);
				// Removing an earlier copy shifts later items down: inserting a at 3 into [a,b,c]
				// removes slot 0, then inserts at 2, giving [b,c,a].
				if (existingValueIndex < index) index--;
			}
			else
				Connect(value);
			base.Insert(index, value);
			AnnounceChanged();
		}

		public new void Add(RelatedType value)
		{
			if (value == null) throw new ArgumentNullException(nameof(value));
			// A duplicate is ignored without announcing a change.
			if (Contains(value)) return;
			base.Add(value);
			Connect(value);
			AnnounceChanged();
		}

		public new RelatedType Remove(int index)
		{
			RelatedType value = base[index];
			Disconnect(value);
			RemoveAt(index);
			AnnounceChanged();

			return value;
		}

		public new bool Remove(RelatedType value)
		{
			int index = IndexOf(value);
			if (index < 0) return false;
			Remove(index);
			return true;
		}

		public new void Clear()
		{
			foreach (RelatedType value in this)
				Disconnect(value);

			base.Clear();

			AnnounceChanged();
		}

		public IEnumerable<RelatedType> Remove(Predicate<RelatedType> predicate)
		{
			var removedItems = new List<RelatedType>();
			// Each matching item is disconnected while RemoveAll runs; one change is announced
			// even when nothing matched.
			RemoveAll(item =>
			{
				if (!predicate(item)) return false;
				Disconnect(item);
				removedItems.Add(item);
				return true;
			});
			AnnounceChanged();
			return removedItems;
		}
	}
}
