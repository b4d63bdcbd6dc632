/*
 * Lenient JSON reader producing nested dictionaries, lists, strings, ints, doubles, bools and
 * nulls. ParseValue peeks past blanks and dispatches to ParseObject, ParseArray, ParseString or
 * ParseToken, and containers call back into it with the characters that end an unquoted value.
 * Single quotes, unquoted keys and words, missing commas or colons and unclosed input are all
 * accepted.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;

namespace ElviRa.Utility {
	public sealed class Lson : IJsonParser {
		const string _whitespace = " \t\n\r";
		const string _propkeyterminator = " \t\n\r:,}";
		const string _propvalueterminator = " \t\n\r,}";
		const string _arrayvalueterminator = " \t\n\r,]";
		const string _hexchar = "0123456789abcdefABCDEF";
		const string _numberprefix = "-0123456789";

		/// <summary>
		/// Both types are made with Activator.CreateInstance, so each needs a public parameterless
		/// constructor.
		/// </summary>
		public static readonly IJsonParser Default = new Lson(typeof(HybridDictionary), typeof(ArrayList));
		private readonly Type _dictionarytype;
		private readonly Type _listtype;

		private Lson(Type dictionarytype, Type listtype) {
			if (!dictionarytype.IsClass)
				throw new ArgumentOutOfRangeException("dictionarytype", "Must be a class");
			if (!typeof(IDictionary).IsAssignableFrom(dictionarytype))
				throw new ArgumentOutOfRangeException("dictionarytype", "Must implement IDictionary");
			if (!listtype.IsClass)
				throw new ArgumentOutOfRangeException("listtype", "Must be a class");
			if (!typeof(IList).IsAssignableFrom(listtype))
				throw new ArgumentOutOfRangeException("listtype", "Must implement IList");

			_dictionarytype = dictionarytype;
			_listtype = listtype;
		}

		public object Parse(string json) {
			// Null input gives null, while empty or all-blank input gives string.Empty.
			if (json == null) return null;
			using (TextReader r = new StringReader(json))
				return ParseValue(r, null);
		}

		public object Parse(Stream stream) {
			if (stream == null) return null;
			// Disposing the StreamReader also closes the caller's stream; the TextReader overload
			// leaves its reader open.
			using (TextReader reader = new StreamReader(stream))
				return ParseValue(reader, null);
		}

		public object Parse(TextReader reader) {
			if (reader == null) return null;
			return ParseValue(reader, null);
		}

		private static bool IsWhitespace(int c) {
			return CharacterIs(c, _whitespace);
		}

		private static bool CharacterIs(int c, string characters) {
			return characters.IndexOf((char)c) >= 0;
		}

		private static int Peek(TextReader reader) {
			int c = -1;
			while (IsWhitespace(c = reader.Peek()))
				reader.Read();
			return c;
		}

		private object ParseValue(TextReader reader, string terminators) {
			switch (Peek(reader)) {
				case '{': return ParseObject(reader);
				case '[': return ParseArray(reader);
				case '"': case '\'': return ParseString(reader);
				case -1: return string.Empty;
				// At top level terminators is null, so an unquoted value runs to the end of input;
				// "42 " still gives 42 because trailing blanks are allowed.
				default: return ParseToken(reader, terminators);
			}
		}

		private static object ParseToken(TextReader reader, string terminators) {
			string token = GetToken(reader, terminators);
			switch (token) {
				case "null": return null;
				case "true": return true;
				case "false": return false;
			}
			// Only tokens starting with a minus or digit become numbers, int before double:
			// "2147483648" overflows int and gives a double, and "-" stays a string.
			if (token.Length > 0 && CharacterIs(token[0], _numberprefix)) {
				int i;
				if (int.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, out i))
					return i;
				double d;
				if (double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
					return d;
			}
			return token;
		}

		private static string GetToken(TextReader reader, string terminators) {
			char[] token = new char[512];
			int length = 0, c;
			// The terminator is left unread; the buffer doubles from 512 characters as needed.
			while ((c = reader.Peek()) != -1 && (terminators == null || !CharacterIs(c, terminators))) {
				if (length == token.Length)
					Array.Resize(ref token, token.Length * 2);
				token[length++] = (char)reader.Read();
			}
			return new string(token, 0, length);
		}

		private IDictionary ParseObject(TextReader reader) {
			reader.Read(); // skip opening brace
			IDictionary obj = (IDictionary)Activator.CreateInstance(_dictionarytype);
			int c = Peek(reader);
			if (c == '}' || c == -1) {
				reader.Read();
				return obj;
			}
			while (true) {
				ParseProperty(reader, obj);
				c = Peek(reader);
				// End of input closes the object like a brace; any character but a comma starts
				// the next property, so commas may be left out.
				if (c == '}' || c == -1) {
					reader.Read();
					return obj;
				}
				if (c == ',')
					reader.Read();
			}
		}

		private static void Consume(TextReader reader, char c) {
			if (Peek(reader) == c)
				reader.Read();
		}

		private void ParseProperty(TextReader reader, IDictionary obj) {
			string key;
			int c = Peek(reader);
			if (c == '"' || c == '\'')
				key = ParseString(reader);
			else
				key = GetToken(reader, _propkeyterminator);
			// The colon is optional, and a repeated key overwrites the earlier value.
			Consume(reader, ':');
			object value = ParseValue(reader, _propvalueterminator);
			obj[key] = value;
		}

		private IList ParseArray(TextReader reader) {
			reader.Read();
			IList arr = (IList)Activator.CreateInstance(_listtype);
			int c = Peek(reader);
			if (c == ']' || c == -1) {
				reader.Read();
				return arr;
			}
			while (true) {
				arr.Add(ParseValue(reader, _arrayvalueterminator));
				c = Peek(reader);
				// Same rules as objects: "[1 2,3" yields 1, 2 and 3.
				if (c == ']' || c == -1) {
					reader.Read();
					return arr;
				}
				if (c == ',')
					reader.Read();
			}
		}

		private static string ParseString(TextReader reader) {
			// Either quote opens a string and only the same quote closes it; unclosed, it runs to
			// the end of input.
			int delimiter = reader.Read();
			int length = 0, c;
			char[] buffer = new char[512];
			while ((c = reader.Read()) >= 0) {
				if (c == delimiter)
					break;
				if (c == '\\') {
					c = reader.Read();
					// A backslash at end of input stays a backslash, and unlisted escapes such as
					// \" yield the escaped character.
					switch (c) {
						case -1: c = '\\'; break;
						case 'b': c = '\b'; break;
						case 'f': c = '\f'; break;
						case 'n': c = '\n'; break;
						case 'r': c = '\r'; break;
						case 't': c = '\t'; break;
						case 'u':
							char[] hex = new char[4];
							int i = 0;
							for (; i < 4; ++i) {
								hex[i] = (char)reader.Peek();
								if (!CharacterIs(hex[i], _hexchar))
									break;
								reader.Read();
							}
							if (i == 0) {
								c = 'u';
							} else {
								c = int.Parse(new string(hex, 0, i), NumberStyles.HexNumber);
							}
							break;
					}
				}
				if (length == buffer.Length)
					Array.Resize(ref buffer, buffer.Length * 2);
				buffer[length++] = (char)c;
			}
			return new string(buffer, 0, length);
		}
	}
}
