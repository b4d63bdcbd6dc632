/*
 * List of plain values, duplicates allowed, that notifies the repository after each change and
 * connects nothing. Null written through the indexer removes an item, while Add rejects null.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// List of related entities.
	/// </summary>
	public class ValueVector<ValueType> : List<ValueType>, Vector<ValueType>
	{
		private readonly IEntityRepository _repository;

		public ValueVector(IEntityRepository repository)
		{
			_repository = repository;
		}

		protected void AnnounceChanged()
		{
			_repository.EntityChanged();
		}

		public new ValueType this[int index]
		{
			get
			{
				return base[index];
			}

			set
			{
				if (value == null)
				{
					// Remove.
					RemoveAt(index);
				}
				else
				{
					// An index equal to Count appends; any other index replaces in place.
					if (index == Count)
					{
						// Append.
						base.Add(value);
					}
					else
					{
						// Replace.
						base[index] = value;
					}
				}

				AnnounceChanged();
			}
		}

		public new void Add(ValueType value)
		{
			if (value == null) throw new ArgumentNullException(nameof(value));
			base.Add(value);
			AnnounceChanged();
		}

		public new ValueType Remove(int index)
		{
			ValueType value = this[index];
			RemoveAt(index);
			AnnounceChanged();

			return value;
		}

		public IEnumerable<ValueType> Remove(Predicate<ValueType> predicate)
		{
			List<ValueType> results = new List<ValueType>();
			// Iterating a copy lets items leave the list mid-loop; each removal is announced
			// separately, and base.Remove takes the first equal item.
			foreach (ValueType item in new List<ValueType>(this))
			{
				if (predicate(item))
				{
					base.Remove(item);
					AnnounceChanged();
					results.Add(item);
				}
			}
			return results;
		}
	}
}
