/*
 * Converts decimal and nullable decimal to and from invariant-culture text, so the separator is
 * always '.'. The nullable variant turns null or empty text into null.
 */
using System;
using System.Globalization;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(decimal))]
	public class DecmalConverter : ConverterImpl<decimal> {
		protected override decimal From(string input) {
			return decimal.Parse(input, CultureInfo.InvariantCulture);
		}

		protected override string To(decimal input) {
			// Decimal keeps its scale, so 1.50m is written as "1.50" and parses back unchanged.
			return input.ToString(CultureInfo.InvariantCulture);
		}
	}

	[Converter(typeof(decimal?))]
	public class NullableDecimalConverter : ConverterImpl<decimal?> {
		protected override decimal? From(string input) {
			if (!string.IsNullOrEmpty(input))
				return decimal.Parse(input, CultureInfo.InvariantCulture);
			return null;
		}

		protected override string To(decimal? input) {
			if (input != null)
				return input.Value.ToString(CultureInfo.InvariantCulture);
			return null;
		}
	}
}
