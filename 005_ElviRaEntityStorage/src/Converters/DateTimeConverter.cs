/*
 * Converts DateTime and nullable DateTime to and from text using the invariant culture for both
 * parsing and formatting, so stored text does not depend on the thread's culture. The nullable
 * variant maps null or empty text to null and writes null back as null.
 */
using System;
using System.Globalization;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(DateTime))]
	public class DateTimeConverter : ConverterImpl<DateTime> {
		protected override DateTime From(string input) {
			return DateTime.Parse(input, CultureInfo.InvariantCulture);
		}

		protected override string To(DateTime input) {
			return input.ToString(CultureInfo.InvariantCulture);
		}
	}

	[Converter(typeof(DateTime?))]
	public class NullableDateTimeConverter : ConverterImpl<DateTime?> {
		protected override DateTime? From(string input) {
			if (!string.IsNullOrEmpty(input))
				return DateTime.Parse(input, CultureInfo.InvariantCulture);
			return null;
		}

		protected override string To(DateTime? input) {
			if (input != null)
				return input.Value.ToString(CultureInfo.InvariantCulture);
			return null;
		}
	}
}
