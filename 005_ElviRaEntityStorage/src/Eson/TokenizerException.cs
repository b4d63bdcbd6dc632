/*
 * Raised by Tokenizer for malformed comments, escapes, strings and unexpected end of input.
 */
using System;

namespace ElviRa.EntityStorage.Eson {
	public class TokenizerException : EsonException {
		public TokenizerException() {}

		public TokenizerException(string message)
			: base(message) {}

		public TokenizerException(string message, Exception innerException)
			: base(message, innerException) {}
	}
}
