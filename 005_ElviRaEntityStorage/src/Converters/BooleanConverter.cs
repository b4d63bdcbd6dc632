/*
 * Converts bool and nullable bool to and from text. Values are written as Boolean.TrueString or
 * Boolean.FalseString and read back with Boolean.Parse, which ignores case. The nullable variant
 * maps null or empty text to null, and writes null back as null.
 */
using System;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(bool))]
	public class BooleanConverter : ConverterImpl<bool> {
		protected override bool From(string input) {
			return Boolean.Parse(input);
		}

		protected override string To(bool input) {
			return input ? Boolean.TrueString : Boolean.FalseString;
		}
	}

	[Converter(typeof(bool?))]
	public class NullableBooleanConverter : ConverterImpl<bool?> {
		protected override bool? From(string input) {
			if (!string.IsNullOrEmpty(input))
				return Boolean.Parse(input);
			return null;
		}

		protected override string To(bool? input) {
			if (input != null)
				return input.Value ? Boolean.TrueString : Boolean.FalseString;
			return null;
		}
	}
}
