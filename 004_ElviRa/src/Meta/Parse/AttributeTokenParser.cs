/*
 * Recursive-descent parsing over an AttributeLexer: each method starts on the lexer's current
 * token and leaves the lexer on the first token it did not consume, so the caller decides what
 * comes next by looking at lexer.Type. ParseFilter2 descends ParseAnd, ParseOr, ParsePrimary,
 * ParseTerm, which is what makes "|" bind tighter than "&", and ParsePrimary recurses back into
 * ParseAnd inside parentheses. Syntax errors are FormatExceptions built by lexer.Error, and both
 * entry points reject leftover text by expecting EOF.
 */
using System.Collections.Generic;
using ElviRa.Parsing;

namespace ElviRa.Meta.Parse
{
    /// <summary>
    /// Parses the two filter token forms into trees of <see cref="AST"/> nodes.
    /// <para>ParseFilter reads terms separated by ";": <c>Name="a","b"</c>, <c>Name!="a"</c>,
    /// <c>+Name</c> (exists), <c>-Name</c> (not exists); an unquoted value, such as a "$" parameter,
    /// is kept as PARM, a quoted one as VALUE.</para>
    /// <para>ParseFilter2 reads terms joined by "&amp;" (and) and "|" (or, which binds tighter),
    /// with parentheses for grouping. A term is <c>+Name</c>, <c>-Name</c> or a name, one of the
    /// operators = != &lt; &lt;= &gt; &gt;= ~=, and values: quoted values and unquoted
    /// parameters, separated by commas. The root's children are the and-ed operands; an or of
    /// several operands is an OR node, a parenthesized and an AND node.</para>
    /// </summary>
    public static class AttributeTokenParser
    {
        public static AST ParseFilter(string token)
        {
            var lexer = new AttributeLexer(token);
            var root = new AST(AttributeLexer.FILTER, token, token);
            // At least one term is required: an empty token leaves the lexer at EOF, so ParseName
            // throws "Expected an attribute name".
            root.AddChild(ParseTerm(lexer, false));
            while (lexer.Type == AttributeLexer.SEMICOLON)
            {
                lexer.Advance();
                root.AddChild(ParseTerm(lexer, false));
            }
            Expect(lexer, AttributeLexer.EOF);
            return root;
        }

        public static AST ParseFilter2(string token)
        {
            var lexer = new AttributeLexer(token);
            var root = new AST(AttributeLexer.FILTER, token, token);
            // Example: "A='1'|B='2'&C='3'" gives the root two children, an OR node over the A and
            // B terms and then the C term.
            foreach (var operand in ParseAnd(lexer))
                root.AddChild(operand);
            Expect(lexer, AttributeLexer.EOF);
            return root;
        }

        private static List<AST> ParseAnd(AttributeLexer lexer)
        {
            var operands = new List<AST> { ParseOr(lexer) };
            while (lexer.Type == AttributeLexer.AMPERSAND)
            {
                lexer.Advance();
                operands.Add(ParseOr(lexer));
            }
            return operands;
        }

        private static AST ParseOr(AttributeLexer lexer)
        {
            // The start is taken before the first operand so Group can cut the OR's source text
            // from here to the token after the last operand.
            int start = lexer.Start;
            var operands = new List<AST> { ParsePrimary(lexer) };
            while (lexer.Type == AttributeLexer.PIPE)
            {
                lexer.Advance();
                operands.Add(ParsePrimary(lexer));
            }
            // A lone operand is passed up unwrapped, so an OR node exists only when at least one
            // "|" was read.
            return operands.Count == 1 ? operands[0] : Group(lexer, AttributeLexer.OR, start, operands);
        }

        private static AST ParsePrimary(AttributeLexer lexer)
        {
            if (lexer.Type != AttributeLexer.LPAREN)
                return ParseTerm(lexer, true);
            int start = lexer.Start;
            lexer.Advance();
            var operands = ParseAnd(lexer);
            Expect(lexer, AttributeLexer.RPAREN);
            // "(A='1')" yields the term itself; an AND node is made only for two or more operands
            // inside the parentheses.
            var result = operands.Count == 1 ? operands[0] : Group(lexer, AttributeLexer.AND, start, operands);
            // The closing parenthesis is consumed only after Expect has confirmed it is the
            // current token.
            lexer.Advance();
            return result;
        }

        private static AST Group(AttributeLexer lexer, int type, int start, List<AST> operands)
        {
            // lexer.Start is where the first unconsumed token begins, so the span stops just
            // before it, and Trim drops the whitespace the lexer skipped ahead of that token.
            var match = lexer.Input.Substring(start, lexer.Start - start).Trim();
            var group = new AST(type, match, match);
            operands.ForEach(group.AddChild);
            return group;
        }

        private static AST ParseTerm(AttributeLexer lexer, bool filter2)
        {
            int start = lexer.Start;
            if (lexer.Type == AttributeLexer.PLUS || lexer.Type == AttributeLexer.MINUS)
            {
                int type = lexer.Type == AttributeLexer.PLUS ? AttributeLexer.TERM_EXISTS : AttributeLexer.TERM_NOEXISTS;
                lexer.Advance();
                // The node is created with a null Match, and Match is filled in once the name has
                // been read and the span is known.
                var exists = new AST(type, null, null);
                exists.AddChild(ParseName(lexer));
                exists.Match = lexer.Input.Substring(start, lexer.Start - start).Trim();
                return exists;
            }

            var name = ParseName(lexer);
            int op = lexer.Type;
            // ParseFilter passes false, so only = and != are accepted there; "Estimate<'5'" parsed
            // with ParseFilter throws "Expected an operator", while ParseFilter2 accepts it.
            bool known = op == AttributeLexer.TERM_EQUAL || op == AttributeLexer.TERM_NOTEQUAL
                || (filter2 && (op == AttributeLexer.TERM_LT || op == AttributeLexer.TERM_LTE
                    || op == AttributeLexer.TERM_GT || op == AttributeLexer.TERM_GTE || op == AttributeLexer.TERM_LIKE));
            if (!known)
                throw lexer.Error("Expected an operator");
            lexer.Advance();

            var term = new AST(op, null, null);
            term.AddChild(name);
            do
            {
                if (lexer.Type == AttributeLexer.COMMA)
                    lexer.Advance();
                // A VALUE node keeps the quotes in Match and drops them in Text, so 'a b' gives
                // Match "'a b'" and Text "a b"; an unquoted word such as $p becomes a PARM node
                // with the same Match and Text.
                if (lexer.Type == AttributeLexer.QUOTED)
                    term.AddChild(new AST(AttributeLexer.VALUE, lexer.Input.Substring(lexer.Start, lexer.End - lexer.Start), lexer.Text));
                else if (lexer.Type == AttributeLexer.WORD)
                    term.AddChild(new AST(AttributeLexer.PARM, lexer.Text, lexer.Text));
                else
                    throw lexer.Error("Expected a value");
                lexer.Advance();
            } while (lexer.Type == AttributeLexer.COMMA || lexer.Type == AttributeLexer.QUOTED || lexer.Type == AttributeLexer.WORD);
            // Match spans the whole term from its name through its last value, trimmed.
            term.Match = lexer.Input.Substring(start, lexer.Start - start).Trim();
            return term;
        }

        private static AST ParseName(AttributeLexer lexer)
        {
            // A dotted name such as Owner.Name arrives as a single WORD, because '.' is not among
            // the lexer's symbols.
            if (lexer.Type != AttributeLexer.WORD)
                throw lexer.Error("Expected an attribute name");
            var name = new AST(AttributeLexer.ATTRIBUTE, lexer.Text, lexer.Text);
            lexer.Advance();
            return name;
        }

        private static void Expect(AttributeLexer lexer, int type)
        {
            // Expect is only called with EOF or RPAREN, so these two messages cover every call.
            if (lexer.Type != type)
                throw lexer.Error(type == AttributeLexer.EOF ? "Unexpected text" : "Expected ')'");
        }
    }
}
