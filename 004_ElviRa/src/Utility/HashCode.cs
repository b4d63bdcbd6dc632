using System.Collections;

namespace System {
	/// <summary>
	/// Hash codes combined from several values; a null value counts as 0.
	/// </summary>
	public static class HashCode {
		public static int Hash(params object[] values) {
			return HashAll(values);
		}

		public static int HashAll(IEnumerable values) {
			int hash = 17;
			unchecked {
				foreach (object value in values)
					hash = hash * 31 + (value == null ? 0 : value.GetHashCode());
			}
			return hash;
		}

		public static int HashBytes(byte[] bytes) {
			int hash = 17;
			unchecked {
				foreach (byte b in bytes)
					hash = hash * 31 + b;
			}
			return hash;
		}
	}
}
