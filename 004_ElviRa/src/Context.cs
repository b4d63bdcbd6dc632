/*
 * Holds an ordered list of context terms, each an Oid with an optional multivalue relation
 * qualifier, and converts that list to and from a text token. Terms are joined with "|", and an
 * Oid is separated from its qualifier by ",", so the string constructors parse the form the Token
 * properties produce. Lookups and Merge rely on ContextTerm equality, which compares both the Oid
 * and the qualifier. Through the non-generic ICollection interface, enumeration yields ContextTerm
 * objects.
 */
using System;
using System.Collections;

using ElviRa.Meta;

#pragma warning disable 1591

namespace ElviRa
{
    #region Class(es)

    /// <summary>
    /// Repositry of Contextual Oids and Qualifiers used to indicate use context.
    /// </summary>
    public class Context : ICloneable, ICollection
    {
        #region Contextual Term Class
        /// <summary>
        /// An Oid paired with an optional qualifier; both fields are set only in the constructors
        /// and never changed afterwards.
        /// </summary>
        public class ContextTerm : ICloneable
        {
            #region Instance Data

            private Oid _oid = null;
            private IAttributeDefinition _qualifier = null;

            #endregion Instance Data

            #region Constructor(s)

            internal ContextTerm(Oid oid)
                : this(oid, null)
            { }

            /// <summary>
            /// A null Oid throws. A null qualifier makes an unqualified term and skips both checks.
            /// </summary>
            internal ContextTerm(Oid oid, IAttributeDefinition qualifier)
            {
                if (oid == null)
                    throw new ArgumentNullException("Oid");

                if (qualifier != null)
                {
                    // The qualifier must be a multivalue relation, and the Oid's asset type must
                    // pass Is against the qualifier's asset type, so, as the note says, a
                    // qualifier defined on a supertype is accepted.
                    if (!(qualifier.AttributeType == AttributeType.Relation && qualifier.IsMultivalue))
                        throw new MetaException("Qualifier must be a multivalue relation", qualifier.Token);

                    // NOTE: We allow Term Qualifiers to be set on any of the Work Item supertypes.
                    if (!oid.AssetType.Is(qualifier.AssetType))
                        throw new MetaException("Qualifier does not belong to context " + oid.Token, qualifier.Token);
                }

                _oid = oid;
                _qualifier = qualifier;
            }

            /// <summary>
            /// Parses a single term token; a null or empty token throws ArgumentNullException. The
            /// qualifier is whatever GetAttributeDefinition returns, without the relation and asset
            /// type checks that the other constructor applies.
            /// </summary>
            internal ContextTerm(string token, IMetaModel meta)
            {
                if (token == null || token.Length == 0)
                    throw new ArgumentNullException("Token");

                // Splitting into at most two parts keeps any later commas inside the qualifier
                // text; if there is no comma, the term is unqualified.
                string[] args = token.Split(",".ToCharArray(), 2);
                _oid = Oid.FromToken(args[0], meta);
                if (args.Length > 1)
                    _qualifier = meta.GetAttributeDefinition(args[1]);
            }

            #endregion Constructor(s)

            #region Public Properties

            public Oid Oid
            {
                get { return _oid; }
            }

            public IAssetType AssetType
            {
                get { return _oid.AssetType; }
            }

            public IAttributeDefinition Qualifier
            {
                get { return _qualifier; }
            }

            public string Token
            {
                get
                {
                    if (_qualifier != null)
                        return _oid.Token + "," + _qualifier.Token;
                    return _oid.Token;
                }
            }

            #endregion Public Properties

            #region Public Methods

            public override string ToString()
            {
                return Token;
            }

            public ContextTerm Clone()
            {
                return new ContextTerm(_oid, _qualifier);
            }

            /// <summary>
            /// Two terms are equal when their Oids compare equal with == and their qualifiers are
            /// the same reference, so an unqualified term never equals a qualified one with the
            /// same Oid.
            /// </summary>
            public override bool Equals(object obj)
            {
                ContextTerm other = obj as ContextTerm;
                if (other == null)
                    return false;

                if ((object)this == (object)other)
                    return true;

                return _oid == other._oid && _qualifier == other._qualifier;
            }

            public override int GetHashCode()
            {    // return: Hashcode of oid and of qualifier (if present)
                if (_qualifier == null)
                    return System.HashCode.Hash(_oid);

                return System.HashCode.Hash(_oid, _qualifier);
            }

            /// <summary>
            /// Two nulls are equal, a null is never equal to a term, and otherwise Equals decides.
            /// </summary>
            public static bool operator ==(ContextTerm a, ContextTerm b)
            {
                // If both are null, or both are same instance, return true.
                if (a is null || b is null)
                    return (a is null && b is null);

                return a.Equals(b);
            }
            public static bool operator !=(ContextTerm a, ContextTerm b)
            {
                return !(a == b);
            }

            #endregion Public Methods

            #region Explicit Interface Implementation(s)

            object ICloneable.Clone()
            {
                return Clone();
            }

            #endregion Explicit Interface Implementation(s)
        }
        #endregion Contextual Term Class

        #region Instance Data

        private ArrayList _terms;

        #endregion Instance Data

        #region Constructor(s)

        private Context(ArrayList terms)
        {
            _terms = terms;
        }

        public Context()
            : this(new ArrayList())
        { }

        /// <summary>
        /// Each "|"-separated piece becomes one term; for example, "a|b,c" yields two terms, the
        /// second qualified by "c". An empty piece, such as one left by a trailing "|", throws in
        /// the term constructor.
        /// </summary>
        public Context(string token, IMetaModel meta)
            : this()
        {
            string[] args = token.Split("|".ToCharArray());
            foreach (string arg in args) {
                _terms.Add(new ContextTerm(arg, meta));
            }
        }

        public Context(Oid oid)
            : this(oid, null)
        { }

        public Context(Oid oid, IAttributeDefinition qualifier)
            : this()
        {
            Add(oid, qualifier);
        }

        #endregion Constructor(s)

        #region Public Properties

        /// <summary>
        /// Joins the term tokens with "|" in list order; an empty context gives an empty string.
        /// </summary>
        public string Token
        {
            get {
                string[] tokens = new string[_terms.Count];
                for (int i = 0; i < _terms.Count; i++)
                    tokens[i] = this[i].Token;
                return String.Join("|", tokens);
            }
        }

        #endregion Public Properties

        #region Public Methods

        public override string ToString()
        {
            return Token;
        }

        public void Add(string token, IMetaModel meta)
        {
            _terms.Add(new ContextTerm(token, meta));
        }

        public void Add(Oid oid)
        {
            Add(oid, null);
        }

        /// <summary>
        /// Add keeps duplicates; only Merge skips terms that are already present.
        /// </summary>
        public void Add(Oid oid, IAttributeDefinition qualifier)
        {
            Add(new ContextTerm(oid, qualifier));
        }

        private void Add(ContextTerm term)
        {
            _terms.Add(term);
        }

        public int IndexOf(Oid oid)
        {
            return IndexOf(oid, null);
        }

        /// <summary>
        /// Builds a throwaway term so that ArrayList.IndexOf can match through ContextTerm.Equals.
        /// The term constructor's qualifier checks still apply, so a bad qualifier throws instead
        /// of returning -1. The one-argument forms pass a null qualifier and so find only
        /// unqualified terms.
        /// </summary>
        public int IndexOf(Oid oid, IAttributeDefinition qualifier)
        {
            return IndexOf(new ContextTerm(oid, qualifier));
        }

        private int IndexOf(ContextTerm term)
        {
            return _terms.IndexOf(term);
        }

        public bool Contains(Oid oid)
        {
            return IndexOf(oid) != -1;
        }

        public bool Contains(Oid oid, IAttributeDefinition qualifier)
        {
            return IndexOf(oid, qualifier) != -1;
        }

        private bool Contains(ContextTerm term)
        {
            return IndexOf(term) != -1;
        }

        public ContextTerm this[int index] {
            get { return (ContextTerm)_terms[index]; }
        }

        public void RemoveAt(int index)
        {
            _terms.RemoveAt(index);
        }

        /// <summary>
        /// The clone gets its own list, so adding or removing terms leaves the original untouched,
        /// while the term objects themselves are shared.
        /// </summary>
        public Context Clone()
        {
            return new Context((ArrayList)_terms.Clone());
        }

        /// <summary>
        /// Combines the inputs in order and keeps the first of any equal terms; for example,
        /// merging [A] with [A, B] gives [A, B].
        /// </summary>
        public static Context Merge(params Context[] items)
        {
            Context result = new Context();
            foreach (Context item in items) {
                foreach (ContextTerm term in item) {
                    if (!result.Contains(term))
                        result.Add(term);
                }
            }
            return result;
        }

        #endregion Public Methods

        #region Explicit Interface Implementation(s)

        object ICloneable.Clone()
        {
            return Clone();
        }

        bool ICollection.IsSynchronized {
            get { return _terms.IsSynchronized; }
        }

        public int Count
        {
            get { return _terms.Count; }
        }

        /// <summary>
        /// Copies the terms into the array one slot each, starting at the given index, with no
        /// bounds checks beyond those Array.SetValue makes.
        /// </summary>
        void ICollection.CopyTo(Array array, int index)
        {
            for (int i = 0; i < _terms.Count; i++)
                array.SetValue(_terms[i], index++);
        }

        object ICollection.SyncRoot {
            get { return _terms.SyncRoot; }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _terms.GetEnumerator();
        }

        #endregion Explicit Interface Implementation(s)
    }

    #endregion Class(es)
}
#pragma warning restore 1591
