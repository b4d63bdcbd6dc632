/*
 * Hand-written scanner with one token of lookahead: the constructor scans the first token, and
 * each Advance skips whitespace, records Start, then sets Type, Text and End and moves the cursor
 * to End through Set. Symbol characters become one- or two-character operator tokens. A quote
 * character starts a value that runs to the matching quote. Any other run of characters that are
 * neither symbols nor whitespace is a WORD. Once the input is used up, every further Advance
 * yields EOF again at the same position.
 */
using System;

namespace ElviRa.Parsing
{
    /// <summary>
    /// Splits an attribute token into words, quoted values and operator symbols. The public codes
    /// are also the node types of the trees <see cref="Meta.Parse.AttributeTokenParser"/> builds.
    /// </summary>
    public class AttributeLexer
    {
        /// <summary>
        /// EOF and the codes from 40 up are lexical token types only; the comparison TERM_* codes
        /// are produced here and reused as node types, while FILTER, AND, OR, ATTRIBUTE, PARM,
        /// VALUE, TERM_EXISTS and TERM_NOEXISTS occur only as node types.
        /// </summary>
        public const int EOF = -1;
        public const int FILTER = 1;
        public const int AND = 4;
        public const int OR = 5;
        public const int ATTRIBUTE = 6;
        public const int TERM_EQUAL = 11;
        public const int TERM_NOTEQUAL = 12;
        public const int PARM = 13;
        public const int VALUE = 14;
        public const int TERM_GT = 15;
        public const int TERM_GTE = 16;
        public const int TERM_LT = 17;
        public const int TERM_LTE = 18;
        public const int TERM_LIKE = 19;
        public const int TERM_EXISTS = 29;
        public const int TERM_NOEXISTS = 30;

        public const int WORD = 40;
        public const int QUOTED = 41;
        public const int AMPERSAND = 42;
        public const int PIPE = 43;
        public const int SEMICOLON = 44;
        public const int COMMA = 45;
        public const int LPAREN = 46;
        public const int RPAREN = 47;
        public const int PLUS = 48;
        public const int MINUS = 49;

        /// <summary>
        /// These characters end a WORD, and each has its own case in Advance, so a WORD always
        /// begins on a non-symbol and consumes at least one character; '+', '-', '.' and '$' are
        /// absent, so they can occur inside a word, though a leading + or - is read as PLUS or
        /// MINUS.
        /// </summary>
        private const string Symbols = "&|;,()=!<>~'\"";

        private readonly string _input;
        private int _position;

        public AttributeLexer(string input)
        {
            _input = input ?? throw new ArgumentNullException("input");
            // Scanning the first token here lets the parser read Type right after construction.
            Advance();
        }

        public string Input => _input;

        /// <summary>
        /// The token under the cursor: its code, its text (a quoted value without quotes) and the
        /// span it covers in the input.
        /// </summary>
        public int Type { get; private set; }
        public string Text { get; private set; }
        public int Start { get; private set; }
        public int End { get; private set; }

        public void Advance()
        {
            while (_position < _input.Length && char.IsWhiteSpace(_input[_position]))
                _position++;
            // Start is set after the whitespace skip, so token spans and error positions point at
            // the token itself rather than at the space before it.
            Start = _position;
            if (_position >= _input.Length)
            {
                Set(EOF, _position);
                return;
            }
            char c = _input[_position];
            switch (c)
            {
                case '&': Set(AMPERSAND, _position + 1); return;
                case '|': Set(PIPE, _position + 1); return;
                case ';': Set(SEMICOLON, _position + 1); return;
                case ',': Set(COMMA, _position + 1); return;
                case '(': Set(LPAREN, _position + 1); return;
                case ')': Set(RPAREN, _position + 1); return;
                case '+': Set(PLUS, _position + 1); return;
                case '-': Set(MINUS, _position + 1); return;
                case '=': Set(TERM_EQUAL, _position + 1); return;
                // '!' and '~' must be followed by '=' ("!=" gives TERM_NOTEQUAL, while a lone '!'
                // throws "Unknown operator"); '<' and '>' stand alone as TERM_LT and TERM_GT, or
                // with '=' as TERM_LTE and TERM_GTE.
                case '!': Operator('=', TERM_NOTEQUAL, -1); return;
                case '~': Operator('=', TERM_LIKE, -1); return;
                case '<': Operator('=', TERM_LTE, TERM_LT); return;
                case '>': Operator('=', TERM_GTE, TERM_GT); return;
                case '\'':
                case '"':
                    // A backslash escapes the character after it, as FilterTokenEncode writes
                    // quotes inside values; Text keeps the escapes for the caller to decode.
                    int close = _position + 1;
                    while (close < _input.Length && _input[close] != c)
                        close += _input[close] == '\\' ? 2 : 1;
                    if (close >= _input.Length)
                        throw Error("Unterminated quoted value");
                    Set(QUOTED, close + 1);
                    // This replaces the Text that Set wrote, which still included both quotes.
                    Text = _input.Substring(Start + 1, close - Start - 1);
                    return;
            }
            int end = _position;
            while (end < _input.Length && Symbols.IndexOf(_input[end]) < 0 && !char.IsWhiteSpace(_input[end]))
                end++;
            Set(WORD, end);
        }

        private void Operator(char second, int withSecond, int alone)
        {
            // The bounds check lets an operator at the very end of the input fall back to its
            // single-character form, or to the error.
            if (_position + 1 < _input.Length && _input[_position + 1] == second)
                Set(withSecond, _position + 2);
            else if (alone >= 0)
                Set(alone, _position + 1);
            else
                throw Error("Unknown operator");
        }

        private void Set(int type, int end)
        {
            Type = type;
            End = end;
            Text = _input.Substring(Start, end - Start);
            _position = end;
        }

        /// <summary>
        /// The exception is returned rather than thrown, so callers write throw lexer.Error(...),
        /// and the message reports the current token's Start and the whole input.
        /// </summary>
        public FormatException Error(string message)
        {
            return new FormatException(message + " at position " + Start + " in \"" + _input + "\"");
        }
    }
}
