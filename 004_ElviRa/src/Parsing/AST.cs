namespace ElviRa.Parsing
{
    /// <summary>
    /// Node of a parsed attribute token. Type is one of the <see cref="AttributeLexer"/> codes;
    /// Match is the source text the node covers and Text its value (a quoted value without its
    /// quotes). Children are reached through FirstChild and then NextSibling.
    /// </summary>
    public class AST
    {
        private AST _lastChild;

        public AST(int type, string match, string text)
        {
            Type = type;
            Match = match;
            Text = text;
        }

        public int Type { get; }

        public string Match { get; internal set; }

        public string Text { get; }

        public AST FirstChild { get; private set; }

        public AST NextSibling { get; private set; }

        public void AddChild(AST child)
        {
            if (_lastChild == null)
                FirstChild = child;
            else
                _lastChild.NextSibling = child;
            _lastChild = child;
        }

        public override string ToString() => Match;
    }
}
