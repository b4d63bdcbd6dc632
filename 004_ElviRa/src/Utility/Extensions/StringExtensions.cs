using System;
using System.Text;

namespace ElviRa.Utility.Extensions {
	public static class StringExtensions {
		public static bool EqualsIgnoringCase(this string s, string other) {
			return string.Equals(s, other, StringComparison.OrdinalIgnoreCase);
		}

		public static int IndexOfOrdinal(this string s, string value) {
			return s.IndexOf(value, StringComparison.Ordinal);
		}

		public static bool StartsWithOrdinal(this string s, string value) {
			return s.StartsWith(value, StringComparison.Ordinal);
		}

		public static bool EndsWithOrdinal(this string s, string value) {
			return s.EndsWith(value, StringComparison.Ordinal);
		}

		/// <summary>
		/// The text without one leading occurrence of the prefix; null stays null.
		/// </summary>
		public static string WithoutLeading(this string s, string prefix) {
			return s != null && s.StartsWith(prefix, StringComparison.Ordinal) ? s.Substring(prefix.Length) : s;
		}

		public static bool IsBlank(this string s) {
			return string.IsNullOrWhiteSpace(s);
		}

		/// <summary>
		/// The words of the text, split on white space.
		/// </summary>
		public static string[] SplitTokens(this string s) {
			return (s ?? string.Empty).Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
		}

		/// <summary>
		/// Escapes a value for a quoted filter token: backslash and both quote characters get a
		/// leading backslash, so the value may stand in '…' or "…".
		/// </summary>
		public static string FilterTokenEncode(this string s) {
			StringBuilder sb = new StringBuilder(s.Length);
			foreach (char c in s) {
				if (c == '\\' || c == '\'' || c == '"')
					sb.Append('\\');
				sb.Append(c);
			}
			return sb.ToString();
		}

		/// <summary>
		/// Undoes FilterTokenEncode: a backslash takes the next character as it is.
		/// </summary>
		public static string FilterTokenDecode(this string s) {
			StringBuilder sb = new StringBuilder(s.Length);
			for (int i = 0; i < s.Length; ++i) {
				if (s[i] == '\\' && i + 1 < s.Length)
					++i;
				sb.Append(s[i]);
			}
			return sb.ToString();
		}
	}
}
