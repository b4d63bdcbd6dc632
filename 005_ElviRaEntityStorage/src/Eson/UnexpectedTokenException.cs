/*
 * Reports a token the parser did not expect and lists the expected token types by enum name, as in
 * "Unexpected Token: }; Expected: Identifier". Token keeps the offending text, which is null at
 * end of input.
 */
using System.Collections.Generic;

namespace ElviRa.EntityStorage.Eson {
	public class UnexpectedTokenException : EsonException {
		public readonly string Token;

		private class TokenTypeToString : IVectorTransformer<Tokenizer.TokenType, string> {
			public string Transform(Tokenizer.TokenType s) {
				return s.ToString();
			}
		}

		public UnexpectedTokenException(string token, IEnumerable<Tokenizer.TokenType> expected)
			: base(string.Format("Unexpected Token: {0}; Expected: {1}", token, string.Join(",", new TransformEnumerable<Tokenizer.TokenType, string>(expected, new TokenTypeToString()).ToArray()))) {
			Token = token;
		}
	}
}
