/*
 * Splits text into the tokens Parser consumes: single punctuation marks, '@' for a skipped
 * position, identifiers and EOF. Whitespace, commas and comments are skipped between tokens, so
 * commas are optional separators. Identifiers are either bare runs ending at punctuation or
 * ignored characters, or double-quoted strings on one line, and both accept backslash escapes. The
 * public Contains and RequiresQuotes helpers check text against the same character sets, as Writer
 * does when deciding whether to quote.
 */
using System;
using System.Globalization;
using System.IO;

namespace ElviRa.EntityStorage.Eson {
	public class Tokenizer {
		/// <summary>
		/// Characters a bare identifier cannot carry unescaped: punctuation, space and comma. '"'
		/// and backslash are absent because Writer emits them escaped.
		/// </summary>
		private static readonly char[] _requiresQuotesChars = new char[]{
			'=', '{', '}', ':', '[', ']', '/', '@', '(', ')', ' ', ','
		};

		/// <summary>
		/// Characters that end a bare identifier; backslash is excluded so that it can start an
		/// escape.
		/// </summary>
		private static readonly char[] _punctuationExceptBackslashChars = new char[]{
			'=', '{', '}', ':', '[', ']', '"', '/', '@', '(', ')'
		};

		private static readonly string _punctuationExceptBackslashString = new string(_punctuationExceptBackslashChars);

		private static readonly char[] _whitespaceChars = new char[] {
			' ', '\f', '\n', '\r', '\t', '\v'
		};

		private static readonly string _whitespaceString = new string(_whitespaceChars);

		/// <summary>
		/// Whitespace plus ',' is what SkipJunk discards, and it also ends a bare identifier.
		/// </summary>
		private static readonly char[] _ignoreChars = new char[] {
			' ', '\f', '\n', '\r', '\t', '\v', ','
		};

		private static readonly string _ignoreString = new string(_ignoreChars);

		public enum TokenType {
			OpenCurly,
			CloseCurly,
			OpenSquare,
			CloseSquare,
			OpenParen,
			CloseParen,
			Equal,
			Colon,
			Identifier,
			DefaultValue,
			EOF
		}

		public struct Token {
			public readonly string Value;
			public readonly TokenType Type;

			public Token(string value, TokenType type) {
				Value = value;
				Type = type;
			}
		}

		public static bool RequiresQuotes(string token) {
			return token.IndexOfAny(_requiresQuotesChars) >= 0;
		}

		public static bool ContainsPunctuation(string token) {
			return token.IndexOfAny(_punctuationExceptBackslashChars) >= 0;
		}

		public static bool ContainsWhitespace(string token) {
			return token.IndexOfAny(_whitespaceChars) >= 0;
		}

		public static bool ContainsIgnored(string token) {
			return token.IndexOfAny(_ignoreChars) >= 0;
		}

		private static bool IsWhitespace(int c) {
			return _whitespaceString.IndexOf((char) c) >= 0;
		}

		private static bool IsIgnore(int c) {
			return _ignoreString.IndexOf((char) c) >= 0;
		}

		private static bool IsPunctuationExceptBackslash(int c) {
			return _punctuationExceptBackslashString.IndexOf((char) c) >= 0;
		}

		/// <summary>
		/// Peek and Read skip whitespace but not commas; at end of input both return -1.
		/// </summary>
		private static int Peek(TextReader reader) {
			for (; ; ) {
				int c = reader.Peek();

				if (IsWhitespace(c)) {
					reader.Read();
					continue;
				}

				return c;
			}
		}

		private static int Read(TextReader reader) {
			for (; ; ) {
				int c = reader.Read();

				if (IsWhitespace(c))
					continue;

				return c;
			}
		}

		private static void SkipComment(TextReader reader) {
			Read(reader); // skip /
			int c = Read(reader); // skip * or /

			if (c == '/') {
				while ((c = reader.Read()) != -1)
					if (c == '\n')
						return;

				return;
			}

			if (c == '*') {
				while ((c = reader.Read()) != -1)
					if (c == '*' && Peek(reader) == '/') {
						Read(reader);
						return;
					}

				throw new TokenizerException("Unterminated comment");
			}

			throw new TokenizerException("Unrecognized comment");
		}

		private static void SkipJunk(TextReader reader) {
			for (; ; ) {
				int c = Peek(reader);

				if (IsIgnore(c)) {
					Read(reader);
					continue;
				}

				if (c == '/') {
					SkipComment(reader);
					continue;
				}

				break;
			}
		}

		/// <summary>
		/// Dispatches on the first significant character. Punctuation is consumed here, while a '"'
		/// is left for TokenizeSToken to skip. EOF yields a token with a null Value.
		/// </summary>
		public static Token GetToken(TextReader reader) {
			SkipJunk(reader);
			int c = Peek(reader);

			switch (c) {
				case -1: return new Token(null, TokenType.EOF);
				case ':':
					Read(reader);
					return new Token(":", TokenType.Colon);
				case '(':
					Read(reader);
					return new Token("(", TokenType.OpenParen);
				case ')':
					Read(reader);
					return new Token(")", TokenType.CloseParen);
				case '"': return new Token(TokenizeSToken(reader), TokenType.Identifier);
				case '{':
					Read(reader);
					return new Token("{", TokenType.OpenCurly);
				case '}':
					Read(reader);
					return new Token("}", TokenType.CloseCurly);
				case '[':
					Read(reader);
					return new Token("[", TokenType.OpenSquare);
				case ']':
					Read(reader);
					return new Token("]", TokenType.CloseSquare);
				case '=':
					Read(reader);
					return new Token("=", TokenType.Equal);
				case '@':
					Read(reader);
					return new Token("@", TokenType.DefaultValue);
			}

			if (IsPunctuationExceptBackslash(c) || IsIgnore(c))
				throw new TokenizerException("Unexpected character");

			return new Token(TokenizeCToken(reader), TokenType.Identifier);
		}

		private static string TokenizeCToken(TextReader reader) {
			int i = 0;
			char[] buf = new char[32];
			int c;

			while ((c = reader.Peek()) >= 0) {
				if (IsPunctuationExceptBackslash(c) || IsIgnore(c))
					break;

				reader.Read();

				if (c == '\\') {
					int c1 = reader.Read();

					if (IsWhitespace(c1))
						throw new TokenizerException("Invalid escape sequence");

					switch (c1) {
						case -1: throw new TokenizerException("Unexpected end-of-file");
						case 'f': c = '\f'; break;
						case 'n': c = '\n'; break;
						case 'r': c = '\r'; break;
						case 't': c = '\t'; break;
						case 'v': c = '\v'; break;
						case 'u':
							char[] x = new char[4];
							if (reader.ReadBlock(x, 0, 4) < 4) throw new TokenizerException("Unexpected end-of-file");
							// Non-hex digits throw FormatException from int.Parse rather than
							// TokenizerException.
							c = int.Parse(new string(x), NumberStyles.HexNumber);
							break;

						case '"': case '\\': case '/':
							c = c1;
							break;

						default:
							c = c1;
							break;
					}
				}

				// The buffer starts at 32 chars and doubles when full, so token length is bounded
				// only by memory.
				if (i == buf.Length)
					Array.Resize<char>(ref buf, buf.Length * 2);

				buf[i++] = (char) c;
			}

			return new string(buf, 0, i);
		}

		/// <summary>
		/// Uses the same escapes as bare tokens, but punctuation, spaces and commas are kept. A raw
		/// line break or a missing closing quote throws. '""' gives an empty identifier, which
		/// Writer uses for null and empty values.
		/// </summary>
		private static string TokenizeSToken(TextReader reader) {
			reader.Read(); // skip "
			int i = 0;
			char[] buf = new char[32];
			int c;

			while ((c = reader.Read()) >= 0) {
				if (c == '"')
					return new string(buf, 0, i);

				if (c == '\n' || c == '\r')
					throw new TokenizerException("Unterminated string");

				if (c == '\\') {
					int c1 = reader.Read();

					switch (c1) {
						case -1: throw new TokenizerException("Unexpected end-of-file");
						case '\n': case '\r': throw new TokenizerException("Invalid escape sequence");
						case 'f': c = '\f'; break;
						case 'n': c = '\n'; break;
						case 'r': c = '\r'; break;
						case 't': c = '\t'; break;
						case 'v': c = '\v'; break;
						case 'u':
							char[] x = new char[4];
							if (reader.ReadBlock(x, 0, 4) < 4) throw new TokenizerException("Unexpected end-of-file");
							c = int.Parse(new string(x), NumberStyles.HexNumber);
							break;
						case '"': case '\\': case '/':
							c = c1;
							break;
						default:
							c = c1;
							break;
					}
				}

				if (i == buf.Length)
					Array.Resize<char>(ref buf, buf.Length * 2);

				buf[i++] = (char) c;
			}

			throw new TokenizerException("Unexpected end-of-file");
		}
	}
}
