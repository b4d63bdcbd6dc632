namespace ElviRa.EntityStorage.Utility
{
	/// <summary>
	/// Handy utility functions for converting between hex strings and numeric types.
	/// </summary>
	internal static class Hex
	{
		/// <summary>
		/// Accepts only digits and upper-case 'A'..'F'; other characters index outside the table or
		/// map to 0. Each char shifts in four bits, so "1F" gives (1 &lt;&lt; 4) | 15 = 31, and
		/// more than eight digits drop the high bits.
		/// </summary>
		public static unsafe int ToInt32(string hexString) 
		{
			int intValue = 0; 
			fixed (char* p = hexString) 
			{ 
				char* pch = p;
				while (pch < p + hexString.Length)
				{
					intValue = (intValue << 4) | nibbleValues[*pch++ - '0'];
				}
			}
			return intValue;
		}

		/// <summary>
		/// Indexed by character minus '0'; the entries for the punctuation between '9' and 'A' are
		/// fillers that keep the letters at their offsets.
		/// </summary>
		private static readonly byte[] nibbleValues = new byte[] {
			0,		// '0'
			1,		// '1'
			2,		// '2'
			3,		// '3'
			4,      // '4'
			5, 		// '5'
			6,  	// '6'
			7,      // '7'
			8,      // '8'
			9,      // '9'
			0,		// ':'
			0,		// ';'
			0,		// '<'
			0,		// '='
			0,		// '>'
			0,		// '?'
			0,		// '@'
			10,     // 'A'
			11,     // 'B'
			12,     // 'C'
			13,     // 'D'
			14,     // 'E'
			15,     // 'F'
		};
	}
}
