/*
 * Lazily buffered lookahead over Tokenizer. Tokens are fetched only when peeked or read, and all
 * of them stay in the list. _current is the index of the last consumed token, so -1 means none
 * yet.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ElviRa.EntityStorage.Eson {
	public class TokenReader {
		private TextReader _reader;
		private int _current = -1;
		private List<Tokenizer.Token> _tokens = new List<Tokenizer.Token>();

		public TokenReader(TextReader reader) {
			_reader = reader;
		}

		public Tokenizer.Token ReadToken() {
			EnsureToken(1);
			_current++;
			return _tokens[_current];
		}

		public Tokenizer.Token PeekToken() {
			return PeekToken(1);
		}

		public Tokenizer.Token PeekToken(int ahead) {
			EnsureToken(ahead);
			return _tokens[_current + ahead];
		}

		/// <summary>
		/// On a fresh reader, PeekToken() fetches index 0, and a following ReadToken() returns that
		/// same token without tokenizing again.
		/// </summary>
		private void EnsureToken(int ahead) {
			while (_current + ahead >= _tokens.Count)
				_tokens.Add(Tokenizer.GetToken(_reader));
		}

		override public string ToString() {
			StringBuilder sb = new StringBuilder();

			foreach (Tokenizer.Token token in _tokens)
				sb.Append(token.Value);

			return sb.ToString();
		}
	}
}
