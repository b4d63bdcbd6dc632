/*
 * Converts between byte arrays and hexadecimal text. Encode writes each byte as two lowercase
 * digits, high nibble first. Decode reads the digits back in pairs through Digit and rejects text
 * of odd length or any character that is not a hex digit.
 */
using System;

namespace System.Text {
	/// <summary>
	/// Bytes as hexadecimal text, two digits a byte; Decode takes either case.
	/// </summary>
	public static class Hex {
		const string _digits = "0123456789abcdef";

		public static string Encode(byte[] bytes) {
			if (bytes == null) throw new ArgumentNullException("bytes");
			StringBuilder sb = new StringBuilder(bytes.Length * 2);
			foreach (byte b in bytes)
				sb.Append(_digits[b >> 4]).Append(_digits[b & 0xF]);
			return sb.ToString();
		}

		public static byte[] Decode(string hex) {
			if (hex == null) throw new ArgumentNullException("hex");
			if (hex.Length % 2 != 0) throw new FormatException("Hex text must have an even number of digits");
			byte[] bytes = new byte[hex.Length / 2];
			// Byte i comes from characters 2i and 2i+1; for example, "3F" gives (3 << 4) | 15 =
			// 63.
			for (int i = 0; i < bytes.Length; ++i)
				bytes[i] = (byte)((Digit(hex[2 * i]) << 4) | Digit(hex[2 * i + 1]));
			return bytes;
		}

		private static int Digit(char c) {
			if (c >= '0' && c <= '9') return c - '0';
			if (c >= 'a' && c <= 'f') return c - 'a' + 10;
			if (c >= 'A' && c <= 'F') return c - 'A' + 10;
			throw new FormatException("'" + c + "' is not a hex digit");
		}
	}
}
