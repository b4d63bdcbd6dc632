/*
 * Converts Color values to and from hex text. Reading accepts an optional leading '#' followed by
 * 3, 4, 6 or 8 digits, and short forms have each digit doubled. Writing emits '#' with 6 digits
 * for opaque colors and 8 otherwise. The nullable converter reuses the same static helpers after
 * handling null and empty text.
 */
using System;
using System.Drawing;
using System.Globalization;
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Utility;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(Color))]
	public class ColorConverter : ConverterImpl<Color> {
		/// <summary>
		/// The alpha byte set to 0xFF; unchecked is needed because that value exceeds int.MaxValue.
		/// </summary>
		private const int FullAlpha = unchecked((int) 0xFF000000);
		
		protected override Color From(string input) {
			return ColorFromString(input);
		}

		internal static Color ColorFromString(string input) {
			if (input[0] == '#')
				input = input.TrimStart('#');

			int color = Hex.ToInt32(input);

			switch(input.Length) {
				case 3:
					int blue = color & 0xF;
					int green = color & 0xF0;
					int red = color & 0xF00;
					// Each nibble is copied into both halves of its byte, so "F80" read as hex
					// yields 0xFFFF8800.
					return Color.FromArgb(FullAlpha | (red << 12) | (red << 8) | (green << 8) | (green << 4) | (blue << 4) | blue);

				case 4:
					int blue2 = color & 0xF;
					int green2 = color & 0xF0;
					int red2 = color & 0xF00;
					int alpha = color & 0xF000;
					// Same doubling with the alpha nibble in the top byte, so "8F80" yields
					// 0x88FF8800.
					return Color.FromArgb((alpha << 16) | (alpha << 12) | (red2 << 12) | (red2 << 8) | (green2 << 8) | (green2 << 4) | (blue2 << 4) | blue2);

				case 6:
					return Color.FromArgb(FullAlpha | color);

				case 8:
					return Color.FromArgb(color);

				default:
					throw new ArgumentException("Unsupported color format: " + input);
			}
		}

		protected override string To(Color input) {
			return ColorToString(input);
		}

		internal static string ColorToString(Color input) {
			int mask = FullAlpha;
			string format = "X6";

			if (input.A != 255) {
				mask = 0;
				format = "X8";
			}

			// Opaque colors drop the alpha byte, so opaque red gives "#FF0000", while alpha 0x80
			// keeps it and gives "#80FF0000".
			return "#" + (input.ToArgb() & ~mask).ToString(format, CultureInfo.InvariantCulture);
		}
	}
	
	[Converter(typeof(Color?))]
	public class NullableColorConverter : ConverterImpl<Color?> {
		protected override Color? From(string input) {
			if (!string.IsNullOrEmpty(input))
				return ColorConverter.ColorFromString(input);
			return null;
		}

		protected override string To(Color? input) {
			if (input != null)
				return ColorConverter.ColorToString(input.Value);
			return null;
		}
	}
}
