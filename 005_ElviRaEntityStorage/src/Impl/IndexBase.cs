/*
 * Dictionary of values keyed by a key that subclasses derive from each value through GetKey; adds,
 * removals and clearing take a lock on the dictionary.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.EntityStorage.Impl
{
	/// <summary>
	/// Simple key/value map.
	/// </summary>
	public abstract class IndexBase<TKey, TValue> : IEnumerable<TValue>
	{
		private readonly IDictionary<TKey, TValue> _data = new Dictionary<TKey, TValue>();

		protected abstract TKey GetKey(TValue value);

		public int Count
		{
			get
			{
				return _data.Count;
			}
		}

		public void AddRaw(TValue value)
		{
			lock (_data)
			{
				// Dictionary.Add throws ArgumentException when another value already has the same
				// key.
				_data.Add(GetKey(value), value);
			}
		}

		public bool Contains(TValue value)
		{
			return Contains(GetKey(value));
		}

		protected bool Contains(TKey key)
		{
			return _data.ContainsKey(key);
		}

		private void CopyTo(TValue[] array, int index)
		{
			_data.Values.CopyTo(array, index);
		}

		public void Clear()
		{
			lock (_data)
			{
				_data.Clear();
			}
		}

		public bool RemoveRaw(TValue value)
		{
			return RemoveRaw(GetKey(value));
		}

		protected bool RemoveRaw(TKey key)
		{
			lock (_data)
			{
				return _data.Remove(key);
			}
		}

		public TValue this[TKey key]
		{
			get
			{
				TValue value;
				// A missing key returns default, null for reference types, instead of throwing.
				if (_data.TryGetValue(key, out value))
					return value;
				return default(TValue);
			}
		}

		public void Rekey(TKey oldKey, TValue value)
		{
			// The value must already report its new key, since AddRaw recomputes it through
			// GetKey.
			RemoveRaw(oldKey);
			AddRaw(value);
		}

		private bool IsReadOnly => false;

		public IEnumerator<TValue> GetEnumerator()
		{
			return _data.Values.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
}
