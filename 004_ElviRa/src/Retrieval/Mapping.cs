/*
 * Projects query results into objects of type T. Fluent calls build up one Query2 for an asset
 * type: selected attributes, filters, finds, sorting and paging. They also register data sources,
 * each with an action that copies an asset value into a T. Retrieve or RetrievePagedResult then
 * runs the query and builds a new T for each returned asset, running every assignment and then
 * every Each initializer, and optionally visiting the items as a tree. The query lives in the
 * instance, so each call changes state that later calls and retrievals share.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Meta;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa.Retrieval {
    internal class Mapping<T> : IMapping<T>, IMappingIntermediate<T> {
        private readonly IAssetType _assetType;

        /// <summary>
        /// Kept in registration order, and Assign runs them in this order for each asset.
        /// </summary>
        private readonly IList<Assignment> _assignments = new List<Assignment>();
        private readonly IList<Action<T>> _initializers = new List<Action<T>>();
        /// <summary>
        /// Being a stack, the OrderBy call made last is popped and applied first when sorting is
        /// built at retrieval.
        /// </summary>
        private readonly Stack<OrderBy> _orderBys = new Stack<OrderBy>();
        private readonly IRetrieveData _retriever;
        private readonly Func<Oid, T> _getNew;
        private readonly IMetaModel _meta;
        /// <summary>
        /// Set by TreeBy; while it is null, ProjectItems visits nothing.
        /// </summary>
        private Action<T, T, int> _visitItem;
        private bool _provideRootsOnly;

        private readonly Query2 _query;

        /// <summary>
        /// Pairs the place a value comes from with the action that stores it into a T.
        /// </summary>
        private struct Assignment {
            public IMappingDataSource DataSource;
            public Action<T, object> MapAction;
        }

        public Mapping(string assetTypeToken, IRetrieveData retriever, IMetaModel meta, Func<Oid, T> getNew) {
            _retriever = retriever;
            _meta = meta;
            _getNew = getNew;
            _assetType = _meta.GetAssetType(assetTypeToken);
            _query = new Query2(_assetType);
        }

        public IMapping<T> Map(IMappingDataSource dataSource, Action<T, object> mapAction) {
            _assignments.Add(new Assignment {
                DataSource = dataSource,
                MapAction = mapAction
            });

            // Adding the source's attributes to the selection is what lets GetValue find them on
            // returned assets. For AttributeMappingDataSource, this call is also where its
            // definition is resolved.
            _query.Selection.Add(dataSource.GetSelection(_assetType));
            return this;
        }

        public IMapping<T> Map<V>(IMappingDataSource dataSource, Action<T, V> mapAction) {
            // The conversion to V is looked up once, when the mapping is registered. The cast to V
            // runs for each value, so a conversion result that is not a V throws at assignment
            // time.
            var assigner = MapConversionHelper.GetTypeConversion(typeof (V));
            Action<T, object> untypedAction = (t, value) => mapAction(t, (V) assigner(value));

            return Map(dataSource, untypedAction);
        }

        /// <summary>
        ///     Attempt to locate the Attribute Definition by a nice-name/token and assigned into the mapped item, if
        ///     it exists.
        /// </summary>
        /// <param name="attributeDefinitionName"> a nice-name or attribute definition token </param>
        /// <param name="mapAction"> the action to fire if the attribute value is not null </param>
        /// <returns> a Mapping context to continue composing actions </returns>
        public IMapping<T> Map(string attributeDefinitionName, Action<T, object> mapAction) {
            return Map(new AttributeMappingDataSource(attributeDefinitionName, _meta), mapAction);
        }

        /// <summary>
        ///     Attempt to locate the Attribute Definition by a nice-name/token and assigned into the mapped item, if
        ///     it exists.
        /// </summary>
        /// <typeparam name="V"> the .Net type to coerce to </typeparam>
        /// <param name="attributeDefinitionName"> a nice-name or attribute definition token </param>
        /// <param name="mapAction"> the action to fire if the attribute value is not null </param>
        /// <returns> a Mapping context to continue composing actions </returns>
        public IMapping<T> Map<V>(string attributeDefinitionName, Action<T, V> mapAction) {
            return Map(new AttributeMappingDataSource(attributeDefinitionName, _meta), mapAction);
        }

        public IMapping<T> ConsiderDeleted() {
            _query.ConsiderDeleted = true;
            return this;
        }

        public IMapping<T> ConsiderActivityStream(bool hasMoment) {
            _query.ConsiderActivityStream = hasMoment;
            return this;
        }

        public IMapping<T> ExcludeTotalCount() {
            _query.NeedTotal = false;
            return this;
        }

        public IMapping<T> IncludeTotalCount() {
            _query.NeedTotal = true;
            return this;
        }

        public T Retrieve(string oidToken) {
            var oid = Oid.FromToken(oidToken, _meta);

            // A null Oid is rejected before the query is touched.
            if (oid.IsNull) {
                throw new ArgumentNullException("oidToken", "Cannot retrieve an asset with Oid NULL");
            }

            // The root stays on the query afterwards, so later retrievals through this mapping
            // keep the same root.
            _query.RootOid = oid;
            _query.RootRelation = _assetType.GetAttributeDefinition("ID");
            var results = Retrieve();
            // Only the first projected item is returned; an empty result throws
            // AssetMissingException.
            return results.Any() ? results.First() : throw new AssetMissingException();
        }

        public IList<T> Retrieve() {
            // Sorting is rebuilt from the default order on every call, then each pending OrderBy
            // is popped onto it. Popping empties the stack, so a second Retrieve sorts by the
            // default order alone.
            _query.OrderBy = new OrderBy(_query.AssetType.DefaultOrderByAttribute, Order.Ascending);
            while (_orderBys.Count != 0) {
                _query.OrderBy = _query.OrderBy.MajorSort(_orderBys.Pop()[0]);
            }

            var queryResult = _retriever.Retrieve(_query);
            return ProjectItems(queryResult);
        }

        /// <summary>
        /// Walks the result tree from parents to children, which is what makes projected[parent]
        /// available when a child is visited.
        /// </summary>
        private IList<T> ProjectItems(IQueryResult results) {
            var items = new Dictionary<Asset, T>();
            var projected = new Dictionary<Asset, T>();

            results.Assets.Recurse((asset, parent, depth) => {
                var item = ItemFromAsset(asset);
                // Dictionary.Add throws if the same asset is walked twice.
                projected.Add(asset, item);
                if (_visitItem != null) {
                    // Roots are visited with default(T) as their parent.
                    var p = parent == null ? default(T) : projected[parent];
                    _visitItem(item, p, depth);
                }

                // When only roots are provided, children are still projected and visited but are
                // not returned.
                if (parent == null || !_provideRootsOnly) {
                    items.Add(asset, item);
                }
            });

            return items.Values.ToList();
        }

        /// <summary>
        /// Unlike Retrieve, this keeps whatever OrderBy the query already has instead of resetting
        /// to the default, and applies pending OrderBy calls on top of it.
        /// </summary>
        public PagedResult<T> RetrievePagedResult() {
            while(_orderBys.Count != 0) {
                _query.OrderBy = _query.OrderBy.MajorSort(_orderBys.Pop()[0]);
            }

            var queryResult = _retriever.Retrieve(_query);

            // Size and Start echo the query's paging as set by Paging; Total comes from the
            // result.
            return new PagedResult<T> {
                Rows = ProjectItems(queryResult),
                Total = queryResult.TotalAvailable,
                Size = _query.Paging.Size,
                Start = _query.Paging.Start
            };
        }

        /// <summary>
        /// The factory builds the T from the asset's Oid. Assignments run before initializers, so
        /// Each callbacks see the mapped values.
        /// </summary>
        private T ItemFromAsset(Asset asset) {
            var t = _getNew(asset.Oid);
            Assign(t, asset);
            Initialize(t);
            return t;
        }

        private void Initialize(T t) {
            foreach (var initializer in _initializers) {
                initializer(t);
            }
        }

        private void Assign(T t, Asset asset) {
            foreach (var assigner in _assignments) {
                var value = assigner.DataSource.GetValue(asset);
                // Null values are skipped, so the map action only ever receives a value, and the T
                // keeps whatever the factory gave it.
                if (value != null) {
                    assigner.MapAction(t, value);
                }
            }
        }

        /// <summary>
        /// Defaults to the relation named Scope.
        /// </summary>
        public IMapping<T> WithinScopes(IEnumerable<Oid> oids) {
            return WithinScopes("Scope", oids);
        }

        public IMapping<T> WithinScopes(string scopeRelation, IEnumerable<Oid> oids) {
            // The name is tried on the asset type first, then as a full token in the meta model.
            if (!_assetType.TryGetAttributeDefinition(scopeRelation, out IAttributeDefinition definition)) {
                definition = _meta.GetAttributeDefinition(scopeRelation);
            }

            _query.Filter.Include(definition, oids);
            return this;
        }

        public IMapping<T> WithinScopes(IEnumerable<string> scopeRelations, IEnumerable<Oid> oids) {
            // Each relation adds its own Include of the same Oids to the filter.
            scopeRelations.ForEach(r => WithinScopes(r, oids));
            return this;
        }

        public IMapping<T> OrderBy(string attributeDefinitionName, Order order) {
            var def = _assetType.GetAttributeDefinition(attributeDefinitionName);
            _orderBys.Push(new OrderBy(def, order));
            return this;
        }

        public IMapping<T> OrderBy(string attributeDefinitionName) {
            return OrderBy(attributeDefinitionName, Order.Ascending);
        }

        public T New(string contextOidToken) {
            return New(Oid.FromToken(contextOidToken, _meta));
        }

        private T New(Oid contextOid) {
            var asset = _retriever.GetNewAsset(_assetType, contextOid);
            return ItemFromAsset(asset);
        }

        public IMapping<T> TreeBy(string parentRelationName, bool provideRootsOnly, Action<T, T, int> visitItem) {
            var parent = _assetType.GetAttributeDefinition(parentRelationName);
            // A second call replaces the parent relation, the visitor and the roots-only flag that
            // ProjectItems reads.
            _query.ParentRelation = parent;
            _provideRootsOnly = provideRootsOnly;
            _visitItem = visitItem;
            return this;
        }

        public IMapping<T> ValidValuesFor<D>(string relationToken, D dto) {
            var relation = _meta.GetAttributeDefinition(relationToken);
            // The helper builds a filter token from the DTO's values and the relation, and that
            // token is parsed into the query's filter.
            _query.Filter.FromToken(ValidValuesHelper.GetValidValuesFilter(new DtoValueMap<D>(dto), relation), _meta);
            return this;
        }

        public IMapping<T> ValidValuesFor(string relationToken, string oidToken) {
            var parentOid = Oid.FromToken(oidToken, _meta);
            var relation = _meta.GetAttributeDefinition(relationToken);
            _query.Filter.FromToken(ValidValuesHelper.GetValidValuesFilter(new StandardAsset(relation.AssetType, parentOid), relation), _meta);
            return this;
        }

        public IMappingIntermediate<T> If(bool condition) {
            // When the condition is false, the following calls go to a Skipper wrapping this
            // mapping instead of to the mapping itself.
            return condition ? (IMappingIntermediate<T>) this : new Skipper<T>(this);
        }

        internal class DtoValueMap<D> : IMap<string, string> {
            private readonly D _dto;
            public DtoValueMap(D dto) {
                _dto = dto;
            }
            public string this[string key] {
                get {
                    // A blank key uses the single-argument GetOid; any other key is passed through
                    // to GetOid.
                    var val = key.IsBlank() ? AutoMapHelper<D>.GetOid(_dto) : AutoMapHelper<D>.GetOid(_dto, key);

                    // A blank result becomes the null Oid token, so the filter is always given a
                    // token.
                    return val.IsBlank() ? Oid.Null.Token : val;
                }
            }
        }

        public T From(Asset asset) {
            return ItemFromAsset(asset);
        }

        public IMapping<T> Where(string attributeName, object value) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            // For relation attributes, a string is read as an Oid token so the filter receives an
            // Oid; every other value is passed unchanged.
            if (attribute.AttributeType == AttributeType.Relation && value is string) {
                value = Oid.FromToken((string) value, _meta);
            }
            _query.Filter.Include(attribute, value);
            return this;
        }

        public IMapping<T> WhereNot(string attributeName, object value) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            if (attribute.AttributeType == AttributeType.Relation && value is string) {
                value = Oid.FromToken((string) value, _meta);
            }
            _query.Filter.Exclude(attribute, value);
            return this;
        }

        public IMapping<T> WhereExists(string attributeName) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            // true adds an existence test; WhereNotExists passes false for the opposite test.
            _query.Filter2.AddExistsTerm(true, attribute);
            return this;
        }

        public IMapping<T> WhereNotExists(string attributeName) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            _query.Filter2.AddExistsTerm(false, attribute);
            return this;
        }

        public IMapping<T> WhereNotClosed() {
            return WhereNot("AssetState", AssetState.Closed);
        }

        public IMapping<T> WhereNotDead() {
            return WhereNot("AssetState", AssetState.Dead);
        }

        public IMapping<T> WhereDeleted() {
            return Where("IsDeleted", true);
        }

        public IMapping<T> Where(Action<IMappingFilter<T>> filterMucking) {
            // The callback gets a filter view over Filter2 and this asset type, and changes the
            // query through that view.
            filterMucking(new MappingFilter<T>(_query.Filter2, this._assetType));
            return this;
        }

        public IMapping<T> WhereLess(string attributeName, object value) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            _query.Filter2.AddOperatorTerm(OpType.LessThan, true, attribute, value);
            return this;
        }

        public IMapping<T> WhereMore(string attributeName, object value) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            _query.Filter2.AddOperatorTerm(OpType.GreaterThan, true, attribute, value);
            return this;
        }

        /// <summary>
        /// Same effect as ConsiderDeleted.
        /// </summary>
        public IMapping<T> IncludeDeleted() {
            _query.ConsiderDeleted = true;
            return this;
        }

        public IMapping<T> Paging(int start, int size) {
            _query.Paging = new Paging(start, size);
            return this;
        }

        public IMapping<T> Find(string queryText) {
            // Searches every searchable attribute of all concrete types under the root asset type.
            var attributes = GetSearchableFields();
            return Find(attributes, queryText);
        }

        public IMapping<T> Find(string attributeName, string queryText) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            return Find(new[] { attribute }, queryText);
        }

        public IMapping<T> Find(IEnumerable<string> attributeNames, string queryText) {
            // Select is lazy, so the names are resolved only when the sequence is enumerated.
            var attributes = attributeNames.Select(ToAttributeFromNameOrToken);
            return Find(attributes, queryText);
        }

        private IMapping<T> Find(IEnumerable<IAttributeDefinition> attributes, string queryText) {
            var selection = new AttributeSelection(attributes);
            _query.Find = new QueryFind(selection, queryText);
            return this;
        }

        public IMapping<T> FuzzyFind(string queryText) {
            var attributes = GetSearchableFields();
            return FuzzyFind(attributes, queryText);
        }

        private List<IAttributeDefinition> GetSearchableFields() {
            var searchableWords = new List<IAttributeDefinition>();

            foreach (var concreteType in this._query.AssetType.Root.ConcreteAssetTypes) {
                var types = concreteType.GetAllAttributeDefinitions().Where(def => def.IsSearchable);
                // Each definition is replaced by its base when it has one, and nothing removes
                // repeats. A base shared by several concrete types therefore appears once per
                // type.
                searchableWords.AddRange(types.Select(def => def.Base ?? def));
            }

            return searchableWords;
        }


        /// <summary>
        /// The "fuzzy find" is as easy as it appears. It simply applies the wildcard operator "*" to each
        /// search term for you, and devolves to a basic find for the rest of the logic processed on the
        /// server.
        /// </summary>
        public IMapping<T> FuzzyFind(string attributeName, string queryText) {
            var attribute = _query.AssetType.GetAttributeDefinition(attributeName);
            return FuzzyFind(new[] { attribute }, queryText);
        }

        public IMapping<T> FuzzyFind(IEnumerable<string> attributeNames, string queryText) {
            var attributes = attributeNames.Select(ToAttributeFromNameOrToken);
            return FuzzyFind(attributes, queryText);
        }

        private IAttributeDefinition ToAttributeFromNameOrToken(string attributeNameOrToken) {
            // A dot marks a full token resolved through the meta model; a plain name is looked up
            // on the query's asset type.
            if (attributeNameOrToken.Contains(".")) {
                return _meta.GetAttributeDefinition(attributeNameOrToken);
            }

            return _query.AssetType.GetAttributeDefinition(attributeNameOrToken);
        }

        private IMapping<T> FuzzyFind(IEnumerable<IAttributeDefinition> attributes, string queryText) {
            var searchTerms = queryText.SplitTokens();
            // Blank query text leaves any earlier Find in place and adds none.
            if (searchTerms.IsEmpty()) {
                return this;
            }

            var selection = new AttributeSelection(attributes);
            _query.Find = new QueryFind(selection, ApplyFuzzyFindToEachTerm(searchTerms));
            return this;
        }

        private string ApplyFuzzyFindToEachTerm(IEnumerable<string> searchTerms) {
            // Each term gets a trailing *, and the terms are quoted and joined with AND; for the
            // terms foo and bar the result is "foo*" AND "bar*".
            var searchTermsWithWildcard = searchTerms.Select(t => t + "*").ToArray();
            const string template = "\"{0}\"";
            return string.Format(template, string.Join("\" AND \"", searchTermsWithWildcard));
        }

        public IMapping<T> Each(Action<T> initializer) {
            // Initializers run in the order added, for every item that ItemFromAsset builds.
            _initializers.Add(initializer);
            return this;
        }

        public IMapping<T> WithFilterContext(string key, object value) {
            _query.FilterContext.Add(key, value);
            return this;
        }

        public IMapping<T> Filter2Token(string token) {
            // Null, empty or whitespace tokens are ignored.
            if (!string.IsNullOrWhiteSpace(token)) _query.Filter2.FromToken(token, _meta);
            return this;
        }

        public IMapping<T> WithCustomQueryModification(Action<IQuery2> modifyQuery) {
            modifyQuery(_query);
            return this;
        }

        public IMapping<T> AsOf(object moment) {
            _query.MomentSlice = moment;
            return this;
        }
    }
}
