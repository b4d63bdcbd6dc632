/*
 * Pairs a name with a long mask and gathers such pairs into an enumerable collection. The
 * collection keeps insertion order and accepts duplicates. The copy constructor copies the other
 * collection's list, so later Adds to either collection leave the other unchanged.
 */
using System.Collections;
using System.Collections.Generic;

namespace ElviRa {
	/// <summary>
	/// A named bit of a mask, such as one right or privilege.
	/// </summary>
	public class NamedBit {
		public NamedBit(string name, long mask) {
			Name = name;
			Mask = mask;
		}

		public string Name { get; private set; }
		public long Mask { get; private set; }
	}

	public class NamedBitCollection : IEnumerable<NamedBit> {
		private readonly List<NamedBit> _bits = new List<NamedBit>();

		public NamedBitCollection() { }

		public NamedBitCollection(NamedBitCollection collection) {
			_bits.AddRange(collection._bits);
		}

		public void Add(NamedBit bit) {
			_bits.Add(bit);
		}

		public IEnumerator<NamedBit> GetEnumerator() {
			return _bits.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator() {
			return GetEnumerator();
		}
	}
}
