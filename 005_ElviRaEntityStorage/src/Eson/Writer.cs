/*
 * Writes entities in the text form Parser reads, driven by a state machine that enforces call
 * order. Each entity takes StartEntity, then any mix of properties, references and lists
 * (StartList, items, EndList), then EndEntity. Out-of-order calls throw WriterException. Values go
 * through ToToken, which escapes and quotes as needed. In formatted mode items sit on their own
 * tab-indented lines; otherwise a single space separates consecutive items.
 */
using System;
using System.Text.RegularExpressions;
using System.IO;

namespace ElviRa.EntityStorage.Eson {
	public class Writer : IEntityWriter {
		private static readonly Regex Escapable = new Regex("[\\f\\n\\r\\t\\v\\\\\"]", RegexOptions.Compiled); // no need for \b
											// since it's not allowed in JSON
		private enum StateList {
			NotStarted,
			BetweenEntity,
			EntityStarted,
			InEntity,
			ListStarted,
			InList
		}

		private TextWriter _writer;
		private StateList _state;
		private bool _formatted;
		private int _indent;
		/// <summary>
		/// Set after an item is written and cleared by every Write; in unformatted mode it makes
		/// the next item emit one separating space.
		/// </summary>
		private bool _needwhitespace;

		public Writer(TextWriter writer, bool formatted) {
			_writer = writer;
			_formatted = formatted;
		}

		public Writer(TextWriter writer)
			: this(writer, false) {}

		private void Write(string data) {
			_needwhitespace = false;
			_writer.Write(data);
		}

		private void ValidateState(params StateList[] isstate) {
			foreach (StateList s in isstate) {
				if (IsState(s))
					return;
			}
			
			throw new WriterException("Entity Writer in invalid state");
		}

		private void ChangeState(StateList tostate) {
			_state = tostate;
		}

		private bool IsState(StateList isstate) {
			return _state == isstate;
		}

		private void Newline() {
			if (_formatted) {
				Write(Environment.NewLine);
			}
		}

		private void Tabs() {
			if (_formatted) {
				Write(new string('\t', _indent));	
			}
		}

		private void Indent() {
			_indent++;
		}

		private void Outdent() {
			_indent--;
		}

		private void HonorWhitespace() {
			if (!_formatted && _needwhitespace) {
				Write(" ");
			}
		}

		private void NeedWhitespace() {
			_needwhitespace = true;
		}

		/// <summary>
		/// Unformatted example: StartEntity("Person","a1"), WriteProperty("x","1"),
		/// WriteProperty("y","a b"), EndEntity() writes a1=Person{x:1 y:"a b"}.
		/// </summary>
		public void StartEntity(string entityType, string entityId) {
			ValidateState(StateList.NotStarted, StateList.BetweenEntity);

			// Only formatted output gets a line break between entities. Unformatted entities
			// follow '}' directly, and the tokenizer splits on that character.
			if (IsState(StateList.BetweenEntity)) {
				Newline();
			}
			
			Write(ToToken(entityId));
			Write("=");
			Write(ToToken(entityType));
			Write("{");

			Indent();
			ChangeState(StateList.EntityStarted);
		}

		public void WriteProperty(string propertyName, string propertyValue) {
			HonorWhitespace();
			ValidateState(StateList.EntityStarted, StateList.InEntity);
			Newline();
			Tabs();
			Write(propertyName);
			Write(":");
			Write(ToToken(propertyValue));
			NeedWhitespace();
			ChangeState(StateList.InEntity);
		}

		public void WritePropertyReference(string propertyName, string entityId) {
			ValidateState(StateList.EntityStarted, StateList.InEntity);
			Newline();
			Tabs();
			HonorWhitespace();
			Write(propertyName);
			Write(":");
			Write(ToToken(entityId));
			NeedWhitespace();
			ChangeState(StateList.InEntity);
		}

		public void StartList(string propertyName) {
			ValidateState(StateList.EntityStarted, StateList.InEntity);
			Newline();
			Tabs();
			HonorWhitespace();
			Write(propertyName);
			Write(":");
			Write("[");

			Indent();
			ChangeState(StateList.ListStarted);
		}

		public void WriteReference(string entityId) {
			ValidateState(StateList.ListStarted, StateList.InList);
			Newline();
			Tabs();
			HonorWhitespace();
			Write(ToToken(entityId));
			NeedWhitespace();
			ChangeState(StateList.InList);
		}

		public void WriteValue(string value) {
			ValidateState(StateList.ListStarted, StateList.InList);
			Newline();
			Tabs();
			HonorWhitespace();
			Write(ToToken(value));
			NeedWhitespace();
			ChangeState(StateList.InList);
		}

		public void EndList() {
			ValidateState(StateList.ListStarted, StateList.InList);

			Outdent();

			// An empty list closes on the same line as '[', giving tags:[].
			if (IsState(StateList.InList)) {
				Newline();
				Tabs();
			}

			Write("]");
			ChangeState(StateList.InEntity);
		}

		public void EndEntity() {
			ValidateState(StateList.EntityStarted, StateList.InEntity);

			Outdent();

			if (IsState(StateList.InEntity)) {
				Newline();
			}

			Write("}");
			ChangeState(StateList.BetweenEntity);
		}

		// Properly handles null and empty strings.
		private static string ToToken(string input) {
			// An empty bare token would write nothing, and the reader would then take the next
			// token as the value. Null therefore reads back as an empty string.
			if (string.IsNullOrEmpty(input)) {
				return "\"\"";
			}

			string escaped = Escape(input);
			
			// Quoting is decided on the escaped text, so control characters never force quotes.
			// "x=1" becomes "\"x=1\"", while a value with a newline stays bare as a\nb.
			if (Tokenizer.RequiresQuotes(escaped)) {
				return "\"" + escaped + "\"";
			}

			return escaped;
		}

		private static string Escape(string input) {
			return Escapable.Replace(input, ToEscapeCode);
		}

		/// <summary>
		/// Regex.Escape already gives \f, \n, \r, \t and \\ in the forms the tokenizer decodes; '"'
		/// and \v are mapped explicitly.
		/// </summary>
		private static string ToEscapeCode(Capture match) {
			switch (match.Value) {
				case "\"":
					return @"\""";
				case "\v":
					return @"\v";
				default:
					return Regex.Escape(match.Value);
			}
		}
	}

	class WriterException : EsonException {
		public WriterException() {}

		public WriterException(string message) : base(message) {}

		public WriterException(string message, Exception innerException) : base(message, innerException) {}
	}
}
