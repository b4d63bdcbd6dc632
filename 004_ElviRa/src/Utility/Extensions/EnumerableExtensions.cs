using System;
using System.Collections.Generic;
using System.Linq;

namespace ElviRa.Utility.Extensions {
	public static class EnumerableExtensions {
		public static void ForEach<T>(this IEnumerable<T> items, Action<T> action) {
			foreach (T item in items)
				action(item);
		}

		/// <summary>
		/// The items in lists of the given size; the last list holds what is left.
		/// </summary>
		public static IEnumerable<IList<T>> ChunksOf<T>(this IEnumerable<T> items, int size) {
			if (size < 1) throw new ArgumentOutOfRangeException("size", size, "Must be at least 1.");
			List<T> chunk = new List<T>(size);
			foreach (T item in items) {
				chunk.Add(item);
				if (chunk.Count == size) {
					yield return chunk;
					chunk = new List<T>(size);
				}
			}
			if (chunk.Count > 0)
				yield return chunk;
		}

		/// <summary>
		/// False for null as for an empty sequence.
		/// </summary>
		public static bool HasItems<T>(this IEnumerable<T> items) {
			return items != null && items.Any();
		}

		public static bool IsEmpty<T>(this IEnumerable<T> items) {
			return !items.Any();
		}

		/// <summary>
		/// Runs the action on each item, with its index, as the sequence is enumerated.
		/// </summary>
		public static IEnumerable<T> Do<T>(this IEnumerable<T> items, Action<T, int> action) {
			int index = 0;
			foreach (T item in items) {
				action(item, index++);
				yield return item;
			}
		}

		public static IEnumerable<T> OrderOrdinallyBy<T>(this IEnumerable<T> items, Func<T, string> key) {
			return items.OrderBy(key, StringComparer.Ordinal);
		}

		public static string Join<T>(this IEnumerable<T> items, string separator) {
			return string.Join(separator, items);
		}

		/// <summary>
		/// The item followed by the others.
		/// </summary>
		public static IEnumerable<T> Concat<T>(this T first, IEnumerable<T> rest) {
			yield return first;
			foreach (T item in rest)
				yield return item;
		}
	}
}
