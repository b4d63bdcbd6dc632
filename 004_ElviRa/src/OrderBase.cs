using System;
using System.Collections;
using System.Linq;

namespace ElviRa
{
    public enum Order
    {
        Ascending,
        Descending
    }

    /// <summary>
    /// Ordered sort terms, most significant first. The token joins the attribute tokens with
    /// commas, a descending term prefixed with "-", for example "-Story.Estimate,Story.Name".
    /// </summary>
    public abstract class OrderBase
    {
        protected OrderTerm[] _terms;

        protected OrderBase(int count)
        {
            _terms = new OrderTerm[count];
        }

        protected OrderBase(OrderTerm term)
        {
            _terms = new[] { term };
        }

        protected OrderBase(IAttributeDefinition attribdef, Order direction) : this(new OrderTerm(attribdef, direction))
        {
        }

        /// <summary>
        /// Every element must be an OrderTerm.
        /// </summary>
        protected OrderBase(IList terms)
        {
            _terms = new OrderTerm[terms.Count];
            for (int i = 0; i < terms.Count; i++)
                _terms[i] = terms[i] as OrderTerm ?? throw new ArgumentException("Order terms must be OrderTerm", "terms");
        }

        /// <summary>
        /// The new term first, then the given terms but the one at skip (-1 skips none), keeping
        /// at most maxkeep terms in all.
        /// </summary>
        protected OrderBase(OrderTerm term, OrderTerm[] terms, int skip, int maxkeep)
        {
            _terms = new[] { term }
                .Concat(terms.Where((existing, index) => index != skip))
                .Take(Math.Max(maxkeep, 0))
                .ToArray();
        }

        protected OrderBase(string token, INameResolver svc)
        {
            var parts = token.Split(',');
            _terms = new OrderTerm[parts.Length];
            for (int i = 0; i < parts.Length; i++)
            {
                var part = parts[i].Trim();
                var direction = Order.Ascending;
                if (part.StartsWith("-", StringComparison.Ordinal))
                {
                    direction = Order.Descending;
                    part = part.Substring(1);
                }
                else if (part.StartsWith("+", StringComparison.Ordinal))
                {
                    part = part.Substring(1);
                }
                var attribdef = svc.ResolveName(part) as IAttributeDefinition
                    ?? throw new FormatException("Invalid order token " + token);
                _terms[i] = new OrderTerm(attribdef, direction);
            }
        }

        public int Count => _terms.Length;

        public OrderTerm this[int index] => _terms[index];

        /// <summary>
        /// Position of the term on this attribute, or -1.
        /// </summary>
        public int IndexOf(IAttributeDefinition attribdef)
        {
            return Array.FindIndex(_terms, term => term.AttributeDefinition == attribdef);
        }

        public string Token => string.Join(",", _terms.Select(term => term.Token));

        public override string ToString() => Token;

        public class OrderTerm
        {
            public OrderTerm(IAttributeDefinition attribdef, Order direction)
            {
                AttributeDefinition = attribdef ?? throw new ArgumentNullException("attribdef");
                Direction = direction;
            }

            public IAttributeDefinition AttributeDefinition { get; }

            public Order Direction { get; }

            public string Token => (Direction == Order.Descending ? "-" : "") + AttributeDefinition.Token;
        }
    }
}
