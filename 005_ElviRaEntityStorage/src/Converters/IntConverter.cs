/*
 * Converts int to and from text with the invariant culture, so digits and sign read and write
 * identically everywhere.
 */
using System.Globalization;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(int))]
	public class IntConverter : ConverterImpl<int> {
		protected override int From(string input) {
			return int.Parse(input, CultureInfo.InvariantCulture);
		}

		protected override string To(int input) {
			return input.ToString(CultureInfo.InvariantCulture);
		}
	}
}
