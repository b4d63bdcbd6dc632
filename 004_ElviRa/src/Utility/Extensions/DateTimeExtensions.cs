using System;
using System.Globalization;

namespace ElviRa.Utility.Extensions {
	public static class DateTimeExtensions {
		public static void MustBeUtc(this DateTime value, string paramName = null) {
			if (value.Kind != DateTimeKind.Utc)
				throw new ArgumentException("DateTime must be UTC but is " + value.Kind, paramName);
		}

		/// <summary>
		/// The same clock time marked as UTC, as for values stored in UTC.
		/// </summary>
		public static DateTime AsUtc(this DateTime value) {
			return DateTime.SpecifyKind(value, DateTimeKind.Utc);
		}

		public static string ToIso8601(this DateTime value) {
			return value.ToString("o", CultureInfo.InvariantCulture);
		}
	}
}
