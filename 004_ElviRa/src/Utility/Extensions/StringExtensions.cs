using System;

namespace ElviRa.Utility.Extensions {
	public static class StringExtensions {
		public static bool EqualsIgnoringCase(this string s, string other) {
			return string.Equals(s, other, StringComparison.OrdinalIgnoreCase);
		}

		public static int IndexOfOrdinal(this string s, string value) {
			return s.IndexOf(value, StringComparison.Ordinal);
		}
	}
}
