/*
 * Presents a Vector of S as a Vector of T: arguments are converted to S through the reversible
 * transformer before delegating, and results are converted back to T. Nothing is cached, so each
 * read or enumerated item runs the transformer again; with EntityIDTypeTransformer that is one
 * lookup in the entity space per access.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.EntityStorage 
{
	public class TransformVector<S, T> : Vector<T>
	{
		private Vector<S> _list;
		private IReversibleVectorTransformer<S, T> _vectorTransformer;

		public TransformVector(Vector<S> list, IReversibleVectorTransformer<S,T> vectorTransformer)
		{
			_list = list;
			_vectorTransformer = vectorTransformer;
		}

		private T Transform(S s)
		{
			return _vectorTransformer.Transform(s);
		}

		private S Transform(T t)
		{
			return _vectorTransformer.Transform(t);
		}

		public int Count
		{
			get
			{
				return _list.Count;
			}
		}

		public T this[int index]
		{
			get
			{
				return Transform(_list[index]);
			}

			set
			{
				_list[index] = Transform(value);
			}
		}
		
		public void Insert(int index, T value)
		{
			_list.Insert(index, Transform(value));
		}

		public void Add(T value)
		{
			_list.Add(Transform(value));
		}

		public T Remove(int index)
		{
			// The removed S is converted back, so the caller receives a T.
			return Transform(_list.Remove(index));
		}

		public void Clear()
		{
			_list.Clear();
		}

		public bool Contains(T value)
		{
			return _list.Contains(Transform(value));
		}

		public int IndexOf(T value)
		{
			return _list.IndexOf(Transform(value));
		}

		public bool Remove(T value)
		{
			return _list.Remove(Transform(value));
		}

		public System.Collections.Generic.IEnumerable<T> Remove(Predicate<T> predicate)
		{
			var removedItems = new List<T>();
			// The predicate sees each item as T, and the same converted items are collected and
			// returned.
			_list.Remove(item =>
			{
				var transformedItem = Transform(item);
				var result = predicate(transformedItem);
				if (result)
					removedItems.Add(transformedItem);
				return result;
			});
			return removedItems;
		}

		public IEnumerator GetEnumerator()
		{
			// The non-generic enumerator routes through the generic one, so both convert items.
			return ((IEnumerable<T>)this).GetEnumerator();
		}

		System.Collections.Generic.IEnumerator<T> IEnumerable<T>.GetEnumerator()
		{
			return new TransformEnumerator(_list.GetEnumerator(), _vectorTransformer);
		}

		private class TransformEnumerator : IEnumerator<T>
		{
			private IEnumerator<S> _wrapped;
			private IReversibleVectorTransformer<S,T> _vectorTransformer;

			public TransformEnumerator(IEnumerator<S> wrapped, IReversibleVectorTransformer<S,T> vectorTransformer)
			{
				_wrapped = wrapped;
				_vectorTransformer = vectorTransformer;
			}

			public bool MoveNext()
			{
				return _wrapped.MoveNext();
			}

			public void Reset()
			{
				_wrapped.Reset();
			}

			object IEnumerator.Current
			{
				get
				{
					return ((IEnumerator<T>)this).Current;
				}
			}

			T IEnumerator<T>.Current
			{
				get
				{
					// Conversion happens on each read of Current, not on MoveNext.
					return _vectorTransformer.Transform(_wrapped.Current);
				}
			}

			public void Dispose() { }
		}
	}
}
