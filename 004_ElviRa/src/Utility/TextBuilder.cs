using System.Collections;

namespace System.Text {
	/// <summary>
	/// Joining and splitting of token text.
	/// </summary>
	public static class TextBuilder {
		public delegate string Stringizer(object value);

		/// <summary>
		/// Joins the items' strings with the separator; a null item gives an empty string.
		/// </summary>
		public static string Join(IEnumerable items, string separator) {
			return Join(items, separator, item => item == null ? string.Empty : item.ToString());
		}

		public static string Join(IEnumerable items, string separator, Stringizer stringizer) {
			StringBuilder sb = new StringBuilder();
			bool first = true;
			foreach (object item in items) {
				if (!first)
					sb.Append(separator);
				sb.Append(stringizer(item));
				first = false;
			}
			return sb.ToString();
		}

		/// <summary>
		/// Splits at the first separator: "a/b/c" gives head "a" and suffix "b/c". Without a
		/// separator the whole text is the head and the suffix is empty.
		/// </summary>
		public static void SplitSuffix(string text, char separator, out string head, out string suffix) {
			int at = text.IndexOf(separator);
			if (at < 0) {
				head = text;
				suffix = string.Empty;
			} else {
				head = text.Substring(0, at);
				suffix = text.Substring(at + 1);
			}
		}
	}
}
