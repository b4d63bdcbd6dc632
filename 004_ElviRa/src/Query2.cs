/*
 * Describes a query over assets and serializes it to XML, along with the context and filter types
 * it uses. A Query2 starts either from a root OID and relation or from an asset type. Subqueries,
 * group queries and sub-selects are further Query2 instances, and all of them share their parent's
 * FilterContext instance. ToXml writes only the parts that differ from their defaults and recurses
 * into the nested queries. QueryContext and QueryFilter keep one term per asset type or per
 * attribute and parse pipe-separated tokens. QueryFilter can also read a parsed filter grammar
 * through FromToken2 and write it back through Token2.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ElviRa
{
    /// <summary>
    /// Describes a query over assets. The source is either a root OID with a root relation (tree traversal)
    /// or an asset type (filtering). The query carries the attribute selection, filters, context, find,
    /// ordering, paging, grouping, a subquery, group queries and sub-selects, and can be serialized to XML.
    /// </summary>
    public class Query2 : IQuery2
    {
        /// <summary>
        /// Read only when RootRelation is null; otherwise AssetType comes from the root relation's
        /// related type.
        /// </summary>
        private readonly IAssetType _assettype;
        private readonly FilterContext _filterContext;
        /// <summary>
        /// These are the explicitly set flags. The IsHistorical and ConsiderDeleted getters can
        /// still return true from the filter contents even when these are false.
        /// </summary>
        private bool _ishistorical;
        private bool _considerdeleted;
        private bool _needTotal;
        /// <summary>
        /// Holds null, DB.Null, an int or a DateTime whose Kind is not Local, as the MomentSlice
        /// setter enforces.
        /// </summary>
        private object _momentslice;

        /// <summary>
        /// Construct Query Tree Traversal Graph.
        /// </summary>
        /// <param name="rootoid">The OID to start the query with. The implicit relation used is <see cref="IAssetType.IDAttribute" />.</param>
        public Query2(Oid rootoid) : this(rootoid, rootoid.AssetType.IDAttribute, false)
        {
        }

        /// <summary>
        /// Construct Query Tree Traversal Graph.
        /// </summary>
        /// <param name="rootoid">OID to start the query with, using the provided <paramref name="rootrelation" />.</param>
        /// <param name="rootrelation">Relationship to traverse off of the base <paramref name="rootoid" />.</param>
        /// <param name="recursive">Determines whether the root relation traversal is recursive.</param>
        public Query2(Oid rootoid, IAttributeDefinition rootrelation, bool recursive)
            : this(rootoid, rootrelation, recursive, new FilterContext())
        {
        }

        /// <summary>
        /// Used by the public tree constructors and by GetSubQuery, GetGroupQuery and SubSelect.
        /// Nested levels pass null for the root OID and hand over their parent's FilterContext, so
        /// every level of one query tree shares the same context object.
        /// </summary>
        private Query2(Oid rootoid, IAttributeDefinition rootrelation, bool recursive, FilterContext filtercontext)
        {
            if (rootrelation == null)
                throw new ArgumentNullException("rootrelation");
            RootOid = rootoid;
            RootRelation = rootrelation;
            Recursive = recursive;
            _filterContext = filtercontext;
        }

        /// <summary>
        /// Construct Query Tree Traversal Graph
        /// </summary>
        /// <param name="rootoid">OID to start the query with</param>
        /// <param name="rootrelation">Relationship to traverse off of the base root OID.</param>
        /// <param name="parentrelation">Parent relationship of the query.</param>
        public Query2(Oid rootoid, IAttributeDefinition rootrelation, IAttributeDefinition parentrelation)
            : this(rootoid, rootrelation, parentrelation, new FilterContext())
        {
        }

        /// <summary>
        /// Parent-relation variant. Recursive stays false here, and ParentRelation becomes
        /// non-null, which makes GetSubQuery refuse further nesting on this level.
        /// </summary>
        private Query2(Oid rootoid, IAttributeDefinition rootrelation, IAttributeDefinition parentrelation, FilterContext filtercontext)
        {
            if (rootrelation == null)
                throw new ArgumentNullException("rootrelation");
            if (parentrelation == null)
                throw new ArgumentNullException("parentrelation");
            RootOid = rootoid;
            RootRelation = rootrelation;
            ParentRelation = parentrelation;
            _filterContext = filtercontext;
        }

        /// <summary>
        /// Construct Filter Query for an asset type.
        /// </summary>
        /// <param name="assettype"></param>
        public Query2(IAssetType assettype) : this(assettype, null)
        {
        }

        /// <summary>
        /// RootRelation stays null, so AssetType returns the given type. Unlike the tree
        /// constructors, a null parent relation is accepted here.
        /// </summary>
        public Query2(IAssetType assettype, IAttributeDefinition parentrelation)
        {
            _assettype = assettype;
            ParentRelation = parentrelation;
            // Each asset-type query gets its own FilterContext, whereas nested levels reuse their
            // parent's.
            _filterContext = new FilterContext();
        }

        /// <summary>
        /// Gets or sets the OID to use as the root of this tree query.
        /// </summary>
        public Oid RootOid { get; set; }

        /// <summary>
        /// Gets or sets the root relation definition.
        /// </summary>
        /// <value>The root relation.</value>
        public IAttributeDefinition RootRelation { get; set; }

        /// <summary>
        /// Gets the <see cref="IAssetType" /> that is used by this Query.
        /// If RootRelation is set, then asset type is derived from it. Otherwise
        /// the asset type the query was constructed with is returned.
        /// </summary>
        /// <value>The type of the asset.</value>
        public IAssetType AssetType
        {
            get
            {
                if (RootRelation != null)
                    return RootRelation.RelatedAssetType;
                return _assettype;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="Query2" /> is recursive.
        /// </summary>
        /// <value><c>true</c> if recursive; otherwise, <c>false</c>.</value>
        public bool Recursive { get; private set; }
        /// <summary>
        /// This can be replaced through Selection; Select always adds to whichever instance is
        /// current.
        /// </summary>
        private AttributeSelection _selection = new AttributeSelection();

        /// <summary>
        /// Gets or sets the <see cref="AttributeSelection" /> for this query.
        /// </summary>
        public AttributeSelection Selection
        {
            get { return _selection; }
            set { _selection = value; }
        }

        /// <summary>
        /// Adds an attribute to the AttributeSelection.
        /// </summary>
        /// <param name="selection">Attribute to select</param>
        public void Select(IAttributeDefinition selection)
        {
            _selection.Add(selection);
        }

        /// <summary>
        /// Adds an attribute to the AttributeSelection.
        /// </summary>
        /// <param name="attributeName">Name of attribute to select</param>
        public void Select(string attributeName)
        {
            // Resolves the name against AssetType. For tree queries, that is the root relation's
            // related type, not the root OID's type.
            _selection.Add(AssetType.GetAttributeDefinition(attributeName));
        }

        /// <summary>
        /// Readonly, so the context can be filled but not swapped out. ToXml writes it only when it
        /// holds terms.
        /// </summary>
        private readonly QueryContext _context = new QueryContext();

        /// <summary>
        /// The query context.
        /// </summary>
        public QueryContext Context
        {
            get { return _context; }
        }

        /// <summary>
        /// The two filter versions live side by side. ConsiderDeleted and IsHistorical inspect
        /// both, and ToXml writes each one only when it has terms.
        /// </summary>
        private QueryFilter _filter = new QueryFilter();

        /// <summary>
        /// Filter used during this query.
        /// </summary>
        public QueryFilter Filter
        {
            get
            {
                return _filter;
            }
            set
            {
                _filter = value;
            }
        }

        private QueryFilter2 _filter2 = new QueryFilter2();

        /// <summary>
        /// Gets or sets the second version of Query Filter.
        /// </summary>
        /// <value>The query filter.</value>
        public QueryFilter2 Filter2
        {
            get
            {
                return _filter2;
            }
            set
            {
                _filter2 = value;
            }
        }

        /// <summary>
        /// Starts as the shared OrderBy.Empty sentinel. ToXml writes ordering only when Count is
        /// above zero.
        /// </summary>
        private OrderBy _orderby = OrderBy.Empty;

        /// <summary>
        /// Gets or sets the asset sequence order. 
        /// </summary>
        public OrderBy OrderBy
        {
            get { return _orderby; }
            set { _orderby = value; }
        }

        /// <summary>
        /// Gets or sets the Find parameter which is used to specify a search
        /// term and a set of fields to match against it.
        /// </summary>
        public QueryFind Find { get; set; }

        /// <summary>
        /// The default Paging reports IsDefault. Until it is changed, ToXml writes neither a Paging
        /// element nor a NeedTotal element.
        /// </summary>
        private Paging _paging = new Paging();

        /// <summary>
        /// Gets or sets the asset sequence page info.
        /// </summary>
        public Paging Paging
        {
            get { return _paging; }
            set { _paging = value; }
        }

        /// <summary>
        /// Starts as GroupBy.Empty and is serialized only when Count is above zero.
        /// </summary>
        private GroupBy _groupby = GroupBy.Empty;

        /// <summary>
        /// Gets or sets the group by statement. Used to group query results.
        /// </summary>
        public GroupBy GroupBy
        {
            get { return _groupby; }
            set { _groupby = value; }
        }

        /// <summary>
        /// Gets the next level subquery, created by <see cref="GetSubQuery(IAttributeDefinition, bool)" />.
        /// </summary>
        public IQuery2 SubQuery { get; private set; }

        /// <summary>
        /// Relation that points to the current level of query.
        /// </summary>
        public IAttributeDefinition ParentRelation { get; set; }

        /// <summary>
        /// Parent OID that points to current level of query.
        /// </summary>
        public Oid ParentOid { get; set; }

        /// <summary>
        /// Gets the <see cref="FilterContext" /> instance.
        /// </summary>
        public FilterContext FilterContext
        {
            get { return _filterContext; }
        }

        /// <summary>
        /// Creates the subquery over a relation. Fails if the query already has a tree defined.
        /// </summary>
        public IQuery2 GetSubQuery(IAttributeDefinition relation, bool recursive)
        {
            // A level may hold only one tree step. The call throws if a subquery already exists,
            // if this query is recursive, or if this query itself has a parent relation.
            if (SubQuery != null || Recursive || ParentRelation != null)
                throw new DataException("Query already has tree defined");
            // The new level has no root OID and shares this query's FilterContext. Because it is
            // stored in SubQuery, a second call on this level fails.
            SubQuery = new Query2(null, relation, recursive, this.FilterContext);
            return SubQuery;
        }

        /// <summary>
        /// Creates the subquery over a relation with a parent relation. Fails if the query already has a tree defined.
        /// </summary>
        /// <param name="relation">Relation that should be included</param>
        /// <param name="parentrelation">Parent relation of the subquery</param>
        /// <returns></returns>
        public IQuery2 GetSubQuery(IAttributeDefinition relation, IAttributeDefinition parentrelation)
        {
            // Same guard as the recursive overload. The new level gets the given parent relation
            // and keeps Recursive false, so it cannot nest further either.
            if (SubQuery != null || Recursive || ParentRelation != null)
                throw new DataException("Query already has tree defined");
            SubQuery = new Query2(null, relation, parentrelation, this.FilterContext);
            return SubQuery;
        }

        private readonly IList<IQuery2> _querygroupby = new List<IQuery2>();

        /// <summary>
        /// Gets the query group queries, which are a part of the Group Query element.
        /// </summary>
        public IEnumerable<IQuery2> GroupQueries
        {
            get { return _querygroupby; }
        }

        /// <summary>
        /// Gets a query that can be used to specify a group by clause.
        /// </summary>
        /// <param name="relation">Relation that extracts group information.</param>
        /// <returns></returns>
        public IQuery2 GetGroupQuery(IAttributeDefinition relation)
        {
            // Group queries are always created recursive, and several can be added, unlike the
            // single subquery. Each one shares this FilterContext.
            IQuery2 querygroup = new Query2(null, relation, true, this.FilterContext);
            _querygroupby.Add(querygroup);
            return querygroup;
        }

        /// <summary>
        /// Writes this Query serialized to an XML writer.
        /// </summary>
        /// <param name="writer">Existing XmlWriter to write to.</param>
        public void ToXml(XmlWriter writer)
        {
            // The element order is fixed: scalar parts first, then SubQuery, each GroupQuery and
            // each SubSelect. Each nested element is filled by the child's own ToXml, so the XML
            // nesting mirrors the query levels.
            if (AssetType != null)
            {
                writer.WriteStartElement("AssetType");
                // This is the derived AssetType, so a tree query writes the root relation's
                // related type here.
                writer.WriteString(AssetType.Token);
                writer.WriteEndElement();
            }
            if (RootOid != null)
            {
                writer.WriteStartElement("RootOid");
                writer.WriteString(RootOid.Token);
                writer.WriteEndElement();
            }
            if (RootRelation != null)
            {
                writer.WriteStartElement("RootRelation");
                writer.WriteString(RootRelation.Token);
                writer.WriteEndElement();
            }
            if (ParentOid != null)
            {
                writer.WriteStartElement("ParentOid");
                writer.WriteString(ParentOid.Token);
                writer.WriteEndElement();
            }
            if (ParentRelation != null)
            {
                writer.WriteStartElement("ParentRelation");
                writer.WriteString(ParentRelation.Token);
                writer.WriteEndElement();
            }
            if (Recursive)
            {
                writer.WriteStartElement("Recursive");
                writer.WriteString(Recursive.ToString());
                writer.WriteEndElement();
            }
            if (Selection.Count > 0)
            {
                writer.WriteStartElement("Selection");
                writer.WriteString(Selection.Token);
                writer.WriteEndElement();
            }
            if (this.Context.Count > 0)
            {
                writer.WriteStartElement("Context");
                writer.WriteString(this.Context.Token);
                // The ContextMap is written as a child element after the context token text. The
                // Map getter creates one on first read, so the element is always present with a
                // context.
                writer.WriteElementString("Map", this.Context.Map.Token);
                writer.WriteEndElement();
            }
            if (this.Filter.Count > 0)
            {
                writer.WriteStartElement("Filter");
                writer.WriteString(this.Filter.Token);
                writer.WriteEndElement();
            }
            // Filter2 is written as a single element, and only when it has top-level terms.
            if(Filter2.Terms.Count > 0)
            {
                writer.WriteElementString("Filter2", Filter2.Token);
            }
            if (_filterContext.Count > 0)
            {
                writer.WriteStartElement("FilterContext");
                writer.WriteString(this.FilterContext.Token);
                writer.WriteEndElement();
            }
            if (Find != null)
            {
                writer.WriteStartElement("Find");
                writer.WriteStartElement("Text");
                writer.WriteString(Find.Value);
                writer.WriteEndElement();
                writer.WriteStartElement("In");
                writer.WriteString(Find.Fields.Token);
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            if (this.OrderBy.Count > 0)
            {
                writer.WriteStartElement("OrderBy");
                writer.WriteString(this.OrderBy.Token);
                writer.WriteEndElement();
            }
            // NeedTotal is written only together with non-default paging, so setting NeedTotal
            // alone leaves no trace in the XML.
            if (!this.Paging.IsDefault)
            {
                writer.WriteStartElement( "Paging" );
                writer.WriteString(this.Paging.Token);
                writer.WriteEndElement();
                writer.WriteStartElement("NeedTotal");
                writer.WriteString(_needTotal.ToString());
                writer.WriteEndElement();
            }
            if (this.GroupBy.Count > 0)
            {
                writer.WriteStartElement("GroupBy");
                writer.WriteString(this.GroupBy.Token);
                writer.WriteEndElement();
            }
            if (MomentSlice != null)
            {
                writer.WriteStartElement("MomentSlice");
                // The serializer is built for the value's runtime type, because MomentSlice may
                // hold an int, a DateTime or DB.Null.
                XmlSerializer[] ser = XmlSerializer.FromTypes(new Type[] {MomentSlice.GetType()});
                ser[0].Serialize(writer, MomentSlice);
                writer.WriteEndElement();
            }
            // Both this element and IsHistorical below write the stored flags, not the values the
            // getters derive from the filters.
            if (_considerdeleted)
            {
                writer.WriteStartElement("ConsiderDeleted");
                writer.WriteString(_considerdeleted.ToString());
                writer.WriteEndElement();
            }
            if (_ishistorical)
            {
                writer.WriteStartElement("IsHistorical");
                writer.WriteString(_ishistorical.ToString());
                writer.WriteEndElement();
            }
            if (SubQuery != null)
            {
                writer.WriteStartElement("SubQuery");
                // The child writes its elements inside the SubQuery element just opened.
                SubQuery.ToXml(writer);
                writer.WriteEndElement();
            }
            foreach (IQuery2 query in GroupQueries)
            {
                writer.WriteStartElement("GroupQuery");
                query.ToXml(writer);
                writer.WriteEndElement();
            }
            foreach( IQuery2 _subselect in SubSelects )
            {
                writer.WriteStartElement("SubSelect");
                _subselect.ToXml(writer);
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Returns an <see cref="XmlNode" /> with this query serialized.
        /// </summary>
        public XmlNode ToXml()
        {
            // The writer targets doc, and the Query element wrapped around the fields becomes
            // doc's DocumentElement, which is returned.
            XmlDocument doc = new XmlDocument();
            XmlWriter writer = new XmlNodeWriter(doc, false);
            writer.WriteStartElement("Query");
            ToXml(writer);
            writer.WriteEndElement();
            return doc.DocumentElement;
        }

        /// <inheritdoc />
        public void Exclude(IAttributeDefinition attributeDefinition, object value)
        {
            // Include and Exclude change only the first-version Filter, never Filter2.
            Filter.Exclude(attributeDefinition, value);
        }

        /// <inheritdoc />
        public void Include(IAttributeDefinition attributeDefinition, object value)
        {
            Filter.Include(attributeDefinition, value);
        }

        /// <inheritdoc />
        public string Token
        {
            // Rebuilds the whole XML on every read, so the token follows later changes to the
            // query.
            get { return ToXml().OuterXml; }
        }

        /// <inheritdoc />
        public bool ConsiderDeleted
        {
            get
            {
                // Returns true if a Filter term, a Filter2 term at any depth or the subquery
                // mentions IsDeleted. Only when none does is the stored flag used. Group queries
                // and sub-selects are not consulted.
                foreach (QueryFilter.Term term in Filter.Terms)
                {
                    if (term.Definition.Name == "IsDeleted")
                        return true;
                }
                if (FilterContains(Filter2, "IsDeleted"))
                    return true;
                if (SubQuery != null && SubQuery.ConsiderDeleted)
                    return true;
                return _considerdeleted;
            }
            set
            {
                _considerdeleted = value;
            }
        }

        /// <inheritdoc />
        public bool IsHistorical
        {
            get
            {
                // A filter on Key or Moment makes the query historical whatever the stored flag
                // says. Unlike ConsiderDeleted, this does not check the subquery.
                foreach (QueryFilter.Term term in Filter.Terms)
                {
                    if (term.Definition.Name == "Key" || term.Definition.Name == "Moment")
                        return true;
                }
                if (FilterContains(Filter2, "Key", "Moment"))
                    return true;
                return _ishistorical;
            }
            set
            {
                _ishistorical = value;
            }
        }

        /// <summary>
        /// Walks the term tree depth-first. Attribute terms match by definition name, And and Or
        /// nodes recurse into their children, and any other term type counts as no match. Filter2
        /// is passed in as the root term of this walk.
        /// </summary>
        private static bool FilterContains(IQueryFilterTerm term, params string[] names)
        {
            switch (term.TermType)
            {
                case TermType.Attribute:
                    var attrterm = (IAttributeTerm)term;
                    foreach (string name in names)
                        if (attrterm.Definition.Name == name)
                            return true;
                    break;
                case TermType.And:
                case TermType.Or:
                    var filter = (IQueryFilter)term;
                    foreach (IQueryFilterTerm child in filter.Terms)
                        if (FilterContains(child, names))
                            return true;
                    break;
            }
            return false;
        }

        /// <inheritdoc />
        public object MomentSlice
        {
            get
            {
                return _momentslice;
            }
            set
            {
                // Null, DB.Null and int pass without checks. Anything else must be a DateTime
                // whose Kind is not Local, so Utc and Unspecified values are kept and other types
                // throw.
                if (value != null && value != DB.Null && !(value is int) )
                {
                    if (!(value is DateTime) )
                        throw new ArgumentTypeException("MomentSlice", "expected null, DB.Null, int, or DateTime");

                    if (((DateTime)value).Kind == DateTimeKind.Local)
                    {
                        throw new ArgumentOutOfRangeException("MomentSlice", "cannot be Local");
                    }
                }
                _momentslice = value;
            }
        }

        private readonly IList<IQuery2> _subselects = new List<IQuery2>();
        /// <inheritdoc />
        public IEnumerable<IQuery2> SubSelects
        {
            get { return _subselects; }
        }

        /// <inheritdoc />
        public IQuery2 SubSelect(IAttributeDefinition relation)
        {
            // Sub-selects are non-recursive, share this FilterContext, and any number can be
            // added.
            Query2 query = new Query2(null, relation, false, this.FilterContext);
            _subselects.Add(query);
            return query;
        }

        /// <inheritdoc />
        public bool NeedTotal
        {
            get { return _needTotal; }
            set { _needTotal = value; }
        }

        /// <inheritdoc />
        public bool ConsiderActivityStream { get; set; }
    }

    /// <summary>
    /// Holds context terms keyed by asset type. ToFilter turns them into a QueryFilter for a target
    /// type through the ContextMap.
    /// </summary>
    public class QueryContext
    {
        private ContextMap _map;
        /// <summary>
        /// ListDictionary enumerates in insertion order, so Token and ToFilter process terms in the
        /// order they were added.
        /// </summary>
        private readonly IDictionary _terms = new System.Collections.Specialized.ListDictionary();

        public QueryContext()
        {
        }

        /// <summary>
        /// Parses the token into the empty dictionary; a null or empty token leaves the context
        /// empty.
        /// </summary>
        public QueryContext(string token, INameResolver svc)
        {
            FromToken(token, svc);
        }

        public int Count
        {
            get { return _terms.Count; }
        }

        public void Remove(IAssetType assettype)
        {
            _terms.Remove(assettype);
        }

        public void Include(IAssetType assettype, object value)
        {
            Term term = (Term)_terms[assettype];
            // The first call for a type creates a term with that call's polarity. Later calls
            // change the existing term through Include or Exclude, whatever polarity it was
            // created with.
            if (term == null)
                _terms.Add(assettype, new Term(assettype, true, value));
            else
                term.Include(value);
        }

        public void Exclude(IAssetType assettype, object value)
        {
            Term term = (Term)_terms[assettype];
            if (term == null)
                _terms.Add(assettype, new Term(assettype, false, value));
            else
                term.Exclude(value);
        }

        /// <summary>
        /// Returns null for an asset type that has no term.
        /// </summary>
        public Term this[IAssetType assettype]
        {
            get
            {
                return (Term)_terms[assettype];
            }
        }

        public ICollection Terms
        {
            get { return _terms.Values; }
        }

        public ContextMap Map
        {
            // Created on first read with two null arguments, so reading Map never returns null
            // unless null was assigned.
            get { return _map ?? (_map = new ContextMap(null, null)); }
            set { _map = value; }
        }

        public void FromToken(string token, INameResolver svc)
        {
            // A null or empty token leaves the context unchanged. Terms are added, not replaced,
            // so an asset type already present makes Add throw.
            if (token == null || token.Length == 0)
                return;
            string[] termtokens = token.Split('|');

            // Set terms.
            foreach (string termtoken in termtokens)
            {
                Term term = Term.FromToken(termtoken, svc);
                _terms.Add(term.AssetType, term);
            }
        }

        public string Token
        {
            get
            {
                return System.Text.TextBuilder.Join(_terms.Values, "|");
            }
        }

        public QueryFilter ToFilter(IAssetType targetassettype)
        {
            QueryFilter filter = new QueryFilter();
            foreach (Term term in _terms.Values)
            {
                // Asset types with no mapping to the target type are skipped, so the filter can
                // have fewer terms than the context. Set replaces any earlier term for the same
                // attribute.
                IAttributeDefinition attributedefinition = this.Map[term.AssetType, targetassettype];
                if (attributedefinition != null)
                    filter.Set(attributedefinition, term.Polarity, term.Values);
            }
            return filter;
        }

        /// <summary>
        /// A context condition on one asset type. The FilterValues base holds polarity and values,
        /// and this class adds the asset type used as the dictionary key.
        /// </summary>
        public class Term : FilterValues
        {
            private readonly IAssetType _assettype;

            public Term(IAssetType assettype, bool polarity) : base(polarity)
            {
                _assettype = assettype;
            }

            public Term(IAssetType assettype, bool polarity, ICollection values)
                : base(polarity, values)
            {
                _assettype = assettype;
            }

            public Term(IAssetType assettype, bool polarity, object value)
                : base(polarity, value)
            {
                _assettype = assettype;
            }

            public IAssetType AssetType
            {
                get { return _assettype; }
            }

            internal string Token
            {
                get
                {
                    // With no value list, the term is written as + or - followed by the type
                    // token. Otherwise, for example, type token T with polarity false and values a
                    // and b gives "T,!=,a,b".
                    if (_values == null)
                    {
                        return (_polarity ? "+" : "-") + _assettype.Token;
                    }

                    StringBuilder buf = new StringBuilder(_assettype.Token);
                    buf.Append(_polarity ? ",=" : ",!=");

                    foreach (object value in _values)
                    {
                        buf.Append(",").Append(value);
                    }

                    return buf.ToString();
                }
            }

            public override string ToString()
            {
                return Token;
            }

            /// <summary>
            /// Reads the Token format back. A + or - prefix builds an exists or not-exists term on
            /// the named type. Otherwise the first part is the type, the second is the marker, and
            /// the rest are OIDs. Any marker other than exactly = gives polarity false.
            /// </summary>
            internal static Term FromToken(string token, INameResolver svc)
            {
                if (token[0] == '+') // Special "Exists" filter.
                {
                    Term term = new Term((IAssetType)svc.ResolveName(token.Substring(1)), true);
                    term.Exists();
                    return term;
                }
                if (token[0] == '-') // Special "NotExists" filter.
                {
                    Term term = new Term((IAssetType)svc.ResolveName(token.Substring(1)), true);
                    term.NotExists();
                    return term;
                }

                string[] parts = token.Split(',');
                IAssetType assettype = (IAssetType)svc.ResolveName(parts[0]);
                bool polarity = (parts[1] == "=");
                // A token with only the type and the marker gives an empty value array. A token
                // with no comma makes parts[1] throw.
                Oid[] values = new Oid[parts.Length - 2];
                for (int i = 2; i < parts.Length; i++)
                {
                    values[i - 2] = Oid.FromToken(parts[i], svc);
                }
                return new Term(assettype, polarity, values);
            }
        }
    }

    /// <summary>
    /// Attribute-keyed filter terms, at most one per attribute definition, in two token formats:
    /// Token with FromToken, and Token2 with FromToken2.
    /// </summary>
    public class QueryFilter
    {
        /// <summary>
        /// Codes compared against the parser's AST node types in _FromToken2 to choose polarity and
        /// how each value is read.
        /// </summary>
        private const int TermEqual = 11;
        private const int TermNotEqual = 12;
        private const int FilterTokenNoQuote = 13;
        private const int FilterTokenQuote = 14;
        private const int TermInclude = 29;
        private const int TermExclude = 30;

        private IDictionary _terms = new System.Collections.Specialized.ListDictionary();

        public QueryFilter()
        {
        }

        public QueryFilter(string token, INameResolver svc)
        {
            FromToken(token, svc);
        }

        public int Count
        {
            get { return _terms.Count; }
        }

        public void Set(IAttributeDefinition attribdef, bool polarity, object value)
        {
            // Set overwrites any existing term for the attribute, whereas Include and Exclude
            // merge into it.
            _terms[attribdef] = new Term(attribdef, polarity, value);
        }

        public void Remove(IAttributeDefinition attribdef)
        {
            _terms.Remove(attribdef);
        }

        public void Include(IAttributeDefinition attribdef, object value)
        {
            SetTerm(true, attribdef, value);
        }

        public void Exclude(IAttributeDefinition attribdef, object value)
        {
            SetTerm(false, attribdef, value);
        }

        public void Exists(IAttributeDefinition attribdef)
        {
            // An existing term is reused with its original polarity and only has Exists called on
            // it; NotExists below works the same way.
            Term term = (Term)_terms[attribdef];
            if (term == null) {
                term = new Term(attribdef, true);
                _terms.Add(attribdef, term);
            }
            term.Exists();
        }

        public void NotExists(IAttributeDefinition attribdef)
        {
            Term term = (Term)_terms[attribdef];
            if (term == null) {
                term = new Term(attribdef, false);
                _terms.Add(attribdef, term);
            }
            term.NotExists();
        }

        /// <summary>
        /// Returns null when the attribute has no term; Equals relies on this.
        /// </summary>
        public Term this[IAttributeDefinition attribdef]
        {
            get { return (Term)_terms[attribdef]; }
        }

        /// <summary>
        /// Equal when both filters hold the same attributes with equal terms. Term order does not
        /// matter, because each term is looked up by its definition.
        /// </summary>
        public override bool Equals(object obj)
        {
            QueryFilter filter = obj as QueryFilter;
            if (filter == null)
                return false;
            if (filter.Count != this.Count)
                return false;
            foreach (Term thisterm in this.Terms)
            {
                Term filterterm = filter[thisterm.Definition];
                if (filterterm == null)
                    return false;
                if (!filterterm.Equals(thisterm))
                    return false;
            }
            return true;
        }

        public override int GetHashCode()
        {
            return HashCode.HashAll(Terms);
        }

        public ICollection Terms
        {
            get { return _terms.Values; }
        }

        public void FromToken(string token, INameResolver svc)
        {
            // Null or empty leaves the filter as it is. Terms are added, so an attribute repeated
            // in the token, or already in this filter, makes Add throw, whereas Merge replaces
            // instead.
            if (String.IsNullOrEmpty(token))
            {
                return;
            }
            string[] termtokens = token.Split('|');

            foreach (string termtoken in termtokens)
            {
                Term term = Term.FromToken(termtoken, svc);
                _terms.Add(term.Definition, term);
            }
        }

        public void FromToken2(string token, INameResolver svc)
        {
            // Any parse, resolve or coerce failure is wrapped in a FormatException that carries
            // the whole token.
            try
            {
                this._FromToken2(token, svc);
            }
            catch (Exception ex)
            {
                throw new FormatException("Invalid QueryFilter token " + token, ex);
            }
        }

        private void _FromToken2(string token, INameResolver svc)
        {
            Parsing.AST filterroot = Meta.Parse.AttributeTokenParser.ParseFilter(token);
            // Each child of the parsed root is one term. Its first child names the attribute, and
            // any later siblings are its values.
            for (Parsing.AST term = filterroot.FirstChild; term != null; term = term.NextSibling)
            {
                bool polarity;
                // Equal and Include give polarity true, NotEqual and Exclude give false. Any other
                // node type aborts the whole parse.
                switch( term.Type )
                {
                    case TermEqual:
                    case TermInclude:
                        polarity = true;
                        break;
                    case TermNotEqual:
                    case TermExclude:
                        polarity = false;
                        break;
                    default:
                        throw new NotSupportedException( "Unsupported Filter Term: " + term.Match );
                }
                // Attribute name
                Parsing.AST filterkid = term.FirstChild;
                IAttributeDefinition attribdef = (IAttributeDefinition)svc.ResolveName( filterkid.Match );
                // Attribute values
                if( term.Type == TermEqual
                    || term.Type == TermNotEqual )
                {
                    IList values = new System.Collections.ArrayList();
                    for( Parsing.AST filterValue = filterkid.NextSibling;
                        filterValue != null;
                        filterValue = filterValue.NextSibling )
                    {
                        switch( filterValue.Type )
                        {
                            // Unquoted values are kept as raw text, while quoted ones are decoded
                            // and then coerced by the attribute. All values are gathered first and
                            // merged as one collection.
                            case FilterTokenNoQuote:
                                values.Add( filterValue.Text );
                                break;
                            case FilterTokenQuote:
                                values.Add( attribdef.Coerce( Utility.Extensions.StringExtensions.FilterTokenDecode( filterValue.Text ) ) );
                                break;
                            default:
                                throw new NotSupportedException( "Unsupported Filter Value: " + filterValue.Match );
                        }
                    }
                    this.SetTerm( polarity, attribdef, values );
                }
                // Non-valued
                else
                {
                    this.SetExists( polarity, attribdef );
                }
            }
        }

        private void SetExists(bool polarity, IAttributeDefinition attribdef)
        {
            // An existing term keeps the polarity it was created with; only Exists or NotExists is
            // applied to it.
            Term term = (Term)_terms[attribdef];
            if (term == null) {
                term = new Term(attribdef, polarity);
                _terms.Add(attribdef, term);
            }
            if (polarity)
                term.Exists();
            else
                term.NotExists();
        }

        private void SetTerm(bool polarity, IAttributeDefinition attribdef, object value)
        {
            // A new term takes the polarity and value as given. For an existing term, Include
            // merges the value and removes the term if it then reports ReturnsAll, while Exclude
            // only merges.
            Term term = (Term)_terms[attribdef];
            if (term == null)
            {
                _terms.Add(attribdef, new Term(attribdef, polarity, value));
            }
            else
            {
                if (polarity)
                {
                    term.Include(value);
                    if (term.ReturnsAll)
                        _terms.Remove(attribdef);
                }
                else
                    term.Exclude(value);
            }
        }

        public string Token
        {
            get
            {
                return System.Text.TextBuilder.Join(_terms.Values, "|");
            }
        }

        public string Token2
        {
            get
            {
                // Same terms as Token, but joined by semicolons and each rendered through
                // Term.Token2.
                return System.Text.TextBuilder.Join(_terms.Values, ";", new System.Text.TextBuilder.Stringizer(TermToToken2));
            }
        }

        private static string TermToToken2(object value)
        {
            return ((Term)value).Token2;
        }

        /// <summary>
        /// Unlike FromToken, an incoming term replaces any existing term for its attribute.
        /// Removing first and then adding moves the replaced attribute to the end of the
        /// enumeration order.
        /// </summary>
        public void Merge(string token, INameResolver svc)
        {
            string[] termtokens = token.Split('|');

            // Set terms.
            foreach (string termtoken in termtokens)
            {
                Term term = Term.FromToken(termtoken, svc);
                if (_terms.Contains(term.Definition))
                {
                    _terms.Remove(term.Definition);
                }
                _terms.Add(term.Definition, term);
            }
        }

        /// <summary>
        /// Later filters win: for each attribute, the term from the last filter containing it is
        /// kept. The terms are shared with the source filters, not copied.
        /// </summary>
        public static QueryFilter Merge(params QueryFilter[] filters)
        {
            QueryFilter target = new QueryFilter();
            foreach (QueryFilter filter in filters)
            {
                foreach (Term term in filter.Terms)
                {
                    // The indexer returns null for a missing key, which is how presence is tested
                    // before the remove and add.
                    if (target._terms[term.Definition] != null)
                    {
                        target._terms.Remove(term.Definition);
                    }
                    target._terms.Add(term.Definition, term);
                }
            }
            return target;
        }

        /// <summary>
        /// One attribute's condition. The FilterValues base holds polarity and values, and this
        /// class adds the attribute definition used as the dictionary key.
        /// </summary>
        public class Term : FilterValues
        {
            private IAttributeDefinition _attribdef;

            public Term(IAttributeDefinition attribdef, bool polarity) : base(polarity)
            {
                _attribdef = attribdef;
            }

            public Term(IAttributeDefinition attribdef, bool polarity, ICollection values)
                : base(polarity, values)
            {
                _attribdef = attribdef;
            }

            public Term(IAttributeDefinition attribdef, bool polarity, object value)
                : base(polarity, value)
            {
                _attribdef = attribdef;
            }

            public IAttributeDefinition Definition
            {
                get { return _attribdef; }
            }

            internal string Token
            {
                get {
                    // With no value list, the term is + or - followed by the attribute token.
                    // Otherwise, for example, token A with polarity true and values 1 and 2 gives
                    // "A,=,1,2".
                    if (_values == null)
                    {
                        return (_polarity ? "+" : "-") + _attribdef.Token;
                    }

                    StringBuilder buf = new StringBuilder(_attribdef.Token);
                    buf.Append(_polarity ? ",=" : ",!=");

                    foreach (object value in _values)
                    {
                        buf.Append(",").Append(value);
                    }

                    return buf.ToString();
                }
            }

            /// <summary>
            /// Uses the attribute Name rather than its Token and puts no comma after the name. For
            /// example, Name Status with polarity false and values x and $y gives Status!= followed
            /// by x encoded in quotes, a comma, and $y left bare. Values starting with $ are
            /// neither quoted nor encoded.
            /// </summary>
            public string Token2
            {
                get
                {
                    if( _values == null )
                    {
                        return (_polarity ? "+" : "-") + _attribdef.Name;
                    }
                    StringBuilder buf = new StringBuilder( _attribdef.Name );
                    buf.Append( _polarity ? "=" : "!=" );
                    foreach( object value in _values )
                    {
                        string xvalue = value.ToString();
                        if( !string.IsNullOrEmpty( xvalue ) && xvalue[ 0 ] == '$' )
                            buf.Append( xvalue ).Append( "," );
                        else
                            buf.Append( "\"" ).Append( Utility.Extensions.StringExtensions.FilterTokenEncode( xvalue ) ).Append( "\"" ).Append( "," );
                    }
                    // Trim drops the comma appended after the last value.
                    return buf.ToString().Trim( ',' );
                }
            }

            public override string ToString()
            {
                return Token;
            }

            /// <summary>
            /// Same layout as the context term's FromToken, but values are coerced by the attribute
            /// definition. Any failure, including a token too short for parts[1], becomes a
            /// FormatException that names the token.
            /// </summary>
            internal static Term FromToken(string token, INameResolver svc)
            {
                try
                {
                    if (token[0] == '+') // Special "Exists" filter.
                    {
                        Term term = new Term((IAttributeDefinition)svc.ResolveName(token.Substring(1)), true);
                        term.Exists();
                        return term;
                    }
                    if (token[0] == '-') // Special "NotExists" filter.
                    {
                        Term term = new Term((IAttributeDefinition)svc.ResolveName(token.Substring(1)), true);
                        term.NotExists();
                        return term;
                    }

                    string[] parts = token.Split(',');
                    IAttributeDefinition attribdef = (IAttributeDefinition)svc.ResolveName(parts[0]);
                    bool polarity = (parts[1] == "=");
                    object[] values = new object[parts.Length - 2];
                    for (int i = 2; i < parts.Length; i++)
                    {
                        values[i - 2] = attribdef.Coerce(parts[i]);
                    }
                    return new Term(attribdef, polarity, values);
                }
                catch (Exception ex)
                {
                    throw new FormatException("Invalid QueryFilter token " + token, ex);
                }
            }

            public override int GetHashCode()
            {
                // Combines the definition token with the base FilterValues hash, so the attribute
                // takes part in the hash as well as the values.
                return HashCode.Hash(Definition.Token, base.GetHashCode());
            }
        }
    }
}
