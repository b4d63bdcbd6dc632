/*
 * One shared, read-only, empty dictionary for each key and value type; adding to it throws
 * NotSupportedException.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace ElviRa.Utility {
	public static class EmptyDictionary<K, V> {
		public static readonly IDictionary<K, V> Default = new ReadOnlyDictionary<K, V>(new Dictionary<K, V>());
	}
}
