namespace ElviRa {
	public static class Compare {
		/// <summary>
		/// Byte-wise equality that reads every byte whatever the first difference, so the time it
		/// takes does not tell where two signatures differ.
		/// </summary>
		public static bool Equal(byte[] a, byte[] b) {
			if (a == null || b == null)
				return a == b;
			if (a.Length != b.Length)
				return false;
			int diff = 0;
			for (int i = 0; i < a.Length; ++i)
				diff |= a[i] ^ b[i];
			return diff == 0;
		}
	}
}
