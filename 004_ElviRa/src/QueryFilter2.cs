/*
 * Builds a tree of query filter terms and renders it back to a text token. QueryFilterTerm is a
 * node with an ordered list of children: attribute leaves (exists, equal, less, greater, like) and
 * nested And or Or groups, whose child tokens are joined with & or |. Parsing runs the other way:
 * AddTokenTerm hands the text to AttributeTokenParser, then ProcessFilter walks the resulting AST,
 * recursing into And and Or nodes and resolving each leaf's attribute name through the
 * INameResolver. QueryFilter2 is the root, an And group whose children are never wrapped in
 * parentheses.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using ElviRa.Meta;
using ElviRa.Meta.Parse;
using ElviRa.Parsing;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa
{
    public abstract class QueryFilterTerm : IQueryFilter, IQueryFilterTerm
    {
        /// <summary>
        /// Children are kept in insertion order; And() and Or() add their new group here before
        /// returning it, so later calls on the returned group fill it in place.
        /// </summary>
        private readonly IList<IQueryFilterTerm> _terms = new List<IQueryFilterTerm>();

        public abstract TermType TermType { get; }
        protected abstract string TokenSeparator { get; }

        public string Token => TextBuilder.Join(Terms, TokenSeparator, TermToToken);

        public ICollection<IQueryFilterTerm> Terms => _terms;

        protected virtual string TermToToken(object value)
        {
            var term = (IQueryFilterTerm)value;
            // A child is parenthesized only when it is a group of the other kind, e.g. an Or group
            // holding b and c inside an And renders as a&(b|c); leaves and groups of the same kind
            // are emitted bare.
            return (term.TermType != TermType && term.TermType != TermType.Attribute) ? "(" + term.Token + ")" : term.Token;
        }

        public void AddExistsTerm(bool polarity, IAttributeDefinition attribdef) =>
            _terms.Add(new AttributeTerm(polarity, attribdef));

        public void AddOperatorTerm(OpType op, bool polarity, IAttributeDefinition attribdef, ICollection values, ICollection parameters) =>
            _terms.Add(new AttributeTerm(op, polarity, attribdef, values, parameters));

        public void AddOperatorTerm(OpType op, bool polarity, IAttributeDefinition attribdef, object value) =>
            _terms.Add(new AttributeTerm(op, polarity, attribdef, value));

        /// <summary>
        /// These overloads build a throwaway AttributeTerm only to read its token; nothing is added
        /// to Terms.
        /// </summary>
        public string GenerateOperatorTermToken(OpType op, bool polarity, IAttributeDefinition attribdef, ICollection values, ICollection parameters) =>
            new AttributeTerm(op, polarity, attribdef, values, parameters).Token;

        public string GenerateOperatorTermToken(OpType op, bool polarity, IAttributeDefinition attribdef, object value) =>
            new AttributeTerm(op, polarity, attribdef, value).Token;

        public string GenerateOperatorTermToken(bool polarity, IAttributeDefinition attribdef) =>
            new AttributeTerm(polarity, attribdef).Token;

        public QueryFilterTerm And()
        {
            var term = new AndFilterTerm();
            _terms.Add(term);
            return term;
        }

        public QueryFilterTerm Or()
        {
            var term = new OrFilterTerm();
            _terms.Add(term);
            return term;
        }

        private class AttributeTerm : FilterValues, IAttributeTerm, IQueryFilterTerm
        {
            private readonly IAttributeDefinition _definition;
            private readonly IList _params; // additional data specified in query for some ops, eg. order= 
            private readonly OpType _op;

            /// <summary>
            /// Exists terms are given no parameter list, so _params stays null; the base Exists()
            /// or NotExists() call is chosen by polarity.
            /// </summary>
            public AttributeTerm(bool polarity, IAttributeDefinition definition) : base(polarity)
            {
                _definition = definition;
                _op = OpType.Exists;
                if (polarity) Exists();
                else NotExists();
            }

            public AttributeTerm(OpType op, bool polarity, IAttributeDefinition definition, ICollection values, ICollection parameters)
                : base(polarity, values)
            {
                _definition = definition;
                _params = new ArrayList(parameters);
                _op = op;
            }

            public AttributeTerm(OpType op, bool polarity, IAttributeDefinition definition, object value) : base(polarity, value)
            {
                _definition = definition;
                _params = new ArrayList();
                _op = op;
            }

            public IAttributeDefinition Definition => _definition;


            public IList Params => _params;


            public OpType OpType => _op;

            public TermType TermType => TermType.Attribute;

            public string Token
            {
                get
                {
                    // For an exists term Params is null, so if Values is null as well the token is
                    // the sign before the name, e.g. +Name or -Name.
                    if (Values == null && Params == null)
                        return OpToken + Definition.Name;

                    var token = new StringBuilder(Definition.Name);
                    token.Append(OpToken);
                    if (Params != null) // special data for specific terms
                        token.Append(TextBuilder.Join(Params, ","));
                    if (Values != null)
                        token.Append(TextBuilder.Join(Values, ",", ValueToToken));
                    return token.ToString();
                }
            }

            private string OpToken
            {
                get
                {
                    // Negative polarity prints the complementary operator: not-less is >= and
                    // not-greater is <=; Like prints ~= whatever its polarity.
                    switch (OpType)
                    {
                        case OpType.Exists: return Polarity ? "+" : "-";
                        case OpType.Equal: return Polarity ? "=" : "!=";
                        case OpType.Less: return Polarity ? "<" : ">=";
                        case OpType.Greater: return Polarity ? ">" : "<=";
                        case OpType.Like: return "~=";
                        default: throw new NotSupportedException("Unsupported OpType: " + OpType);
                    }
                }
            }

            private static string ValueToToken(object value)
            {
                return "'" + (value.ToString().FilterTokenEncode()) + "'";
            }
        }

        private class AndFilterTerm : QueryFilterTerm
        {
            public override TermType TermType => TermType.And;
            protected override string TokenSeparator => "&";
        }

        private class OrFilterTerm : QueryFilterTerm
        {
            public override TermType TermType => TermType.Or;
            protected override string TokenSeparator => "|";
        }

        /// <summary>
        /// Any parse or resolution failure is rethrown as FormatException carrying the token, with
        /// the original as inner exception; terms added before the failure stay in this filter.
        /// </summary>
        public virtual void AddTokenTerm(string token, INameResolver nameResolver)
        {
            try
            {
                var terms = AttributeTokenParser.ParseFilter2(token);
                ProcessFilter(terms, nameResolver, this);
            }
            catch (Exception ex)
            {
                throw new FormatException("Invalid QueryFilter2 token " + token, ex);
            }
        }

        protected static void ProcessFilter(AST filterterm, INameResolver resolver, QueryFilterTerm filter)
        {
            // For each child of the node, an And or Or child first adds a new group to filter and
            // then recurses with that group as the target; anything else is treated as a leaf.
            for (var terms = filterterm.FirstChild; terms != null; terms = terms.NextSibling)
            {
                if (terms.Type == AttributeLexer.AND)
                    ProcessFilter(terms, resolver, filter.And());
                else if (terms.Type == AttributeLexer.OR)
                    ProcessFilter(terms, resolver, filter.Or());
                else
                    ProcessAttributeTerm(terms, resolver, filter);
            }
        }

        private static void ProcessAttributeTerm(AST term, INameResolver resolver, QueryFilterTerm filter)
        {
            bool polarity;
            // Polarity comes from the lexer token type: GTE and LTE are the negated forms of LT
            // and GT, which is how OpToken prints them back.
            switch (term.Type)
            {
                case AttributeLexer.TERM_EXISTS:
                case AttributeLexer.TERM_EQUAL:
                case AttributeLexer.TERM_GT:
                case AttributeLexer.TERM_LT:
                case AttributeLexer.TERM_LIKE:
                    polarity = true;
                    break;
                case AttributeLexer.TERM_NOEXISTS:
                case AttributeLexer.TERM_NOTEQUAL:
                case AttributeLexer.TERM_GTE:
                case AttributeLexer.TERM_LTE:
                    polarity = false;
                    break;
                default:
                    throw new NotSupportedException("Unsupported Filter Term: " + term.Match);
            }

            var name = term.FirstChild;
            // The resolved name is cast to IAttributeDefinition, so a resolver returning another
            // kind of object fails with InvalidCastException, which AddTokenTerm turns into
            // FormatException.
            var attrib = (IAttributeDefinition)resolver.ResolveName(name.Match);

            if (term.Type == AttributeLexer.TERM_EXISTS || term.Type == AttributeLexer.TERM_NOEXISTS)
            {
                filter.AddExistsTerm(polarity, attrib);
                return;
            }

            IList values = new ArrayList(); // attribute filter values
            IList parms = new ArrayList();  // options used by some specific ops
            // The remaining siblings of the name node are PARM options, kept as raw text, or VALUE
            // literals, decoded and passed through the attribute's Coerce.
            for (var value = name.NextSibling; value != null; value = value.NextSibling)
            {
                switch (value.Type)
                {
                    case AttributeLexer.PARM:
                        parms.Add(value.Text);
                        break;
                    case AttributeLexer.VALUE:
                        values.Add(attrib.Coerce(value.Text.FilterTokenDecode()));
                        break;
                    default:
                        throw new NotSupportedException("Unsupported Filter Value: " + value.Match);
                }
            }

            // e.g. a TERM_GTE node becomes OpType.Less with polarity false, which OpToken renders
            // as >= again.
            var op = TermToOpType(term);
            filter.AddOperatorTerm(op, polarity, attrib, values, parms);
        }

        private static OpType TermToOpType(AST term)
        {
            switch (term.Type)
            {
                case AttributeLexer.TERM_EQUAL:
                case AttributeLexer.TERM_NOTEQUAL:
                    return OpType.Equal;
                case AttributeLexer.TERM_LT:
                case AttributeLexer.TERM_GTE:
                    return OpType.Less;
                case AttributeLexer.TERM_GT:
                case AttributeLexer.TERM_LTE:
                    return OpType.Greater;
                case AttributeLexer.TERM_LIKE:
                    return OpType.Like;
                case AttributeLexer.TERM_EXISTS:
                case AttributeLexer.TERM_NOEXISTS:
                    return OpType.Exists;
                default:
                    throw new NotSupportedException("Unsupported Filter Term: " + term.Match);
            }
        }

    }
    /// <summary>
    /// Root filter: children are joined with &amp; like an And group, but TermToToken is overridden
    /// so that no child is parenthesized, Or groups included.
    /// </summary>
    public class QueryFilter2 : QueryFilterTerm
    {
        public QueryFilter2()
        {
        }

        /// <summary>
        /// Parses the token into this filter at once, so invalid text makes the constructor throw
        /// FormatException.
        /// </summary>
        public QueryFilter2(string token, INameResolver resolver)
        {
            FromToken(token, resolver);
        }

        public override TermType TermType => TermType.And;

        protected override string TokenSeparator => "&";

        public override string ToString()
        {
            return Token;
        }

        public void FromToken(string token, INameResolver resolver)
        {
            AddTokenTerm(token, resolver);
        }

        protected override string TermToToken(object value)
        {
            return ((IQueryFilterTerm)value).Token;
        }
    }
}
