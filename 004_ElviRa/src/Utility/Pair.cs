/*
 * Holds two values that cannot be replaced after construction. Equality and hash code both follow
 * the two values, so pairs built from equal values match as dictionary keys. The non-generic Pair
 * fixes both types to object.
 */
using System.Collections.Generic;

namespace ElviRa {
	/// <summary>
	/// Two values compared by value, for use as a dictionary key.
	/// </summary>
	public class Pair<A, B> {
		public readonly A First;
		public readonly B Second;

		public Pair(A first, B second) {
			First = first;
			Second = second;
		}

		public override bool Equals(object obj) {
			// The as cast makes any object that is not a Pair<A, B>, and also null, unequal.
			Pair<A, B> other = obj as Pair<A, B>;
			return other != null && EqualityComparer<A>.Default.Equals(First, other.First)
				&& EqualityComparer<B>.Default.Equals(Second, other.Second);
		}

		public override int GetHashCode() {
			return System.HashCode.Hash(First, Second);
		}
	}

	public class Pair : Pair<object, object> {
		public Pair(object first, object second) : base(first, second) { }
	}
}
