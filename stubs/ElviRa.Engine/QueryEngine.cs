// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): answers a
// Query2 from the assets the store keeps, by asset type or tree root, moment, filters, context,
// find, order and paging, and reads the selected attributes into assets.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElviRa.Meta
{
    internal class QueryEngine
    {
        private readonly AssetStore _store;

        public QueryEngine(AssetStore store)
        {
            _store = store;
        }

        public QueryResult Retrieve(IQuery2 query)
        {
            // Any query with group queries or sub-selects fails here with NotSupportedException,
            // whereas the engine this class imitates answers them.
            if (query.GroupQueries.Any() || query.SubSelects.Any())
                throw new NotSupportedException("Group queries and sub-selects are not kept by the engine stand-in");
            var slice = MomentOf(query);
            var historical = query.IsHistorical && query.MomentSlice == null;
            var rows = Select(query, Candidates(query, slice, historical, null), historical);
            var assets = new AssetList();
            // A version read for a root Oid's own moment can still be saved; one read from history
            // or at a moment slice cannot.
            var viewonly = historical || query.MomentSlice is int || query.MomentSlice is DateTime;

            IList<AssetView> top = rows;
            Dictionary<AssetView, List<AssetView>> children = null;
            if (query.ParentRelation != null)
                top = Tree(rows, query.ParentRelation, out children);
            assets.TotalAvailable = top.Count;
            foreach (var view in top.Skip(query.Paging.Start).Take(query.Paging.Size))
                assets.Add(Build(query, view, viewonly, children));
            return new QueryResult(query, assets, assets.TotalAvailable);
        }

        /// <summary>
        /// Null for now; DB.Null means now too; an int is an audit id; a UTC time is the moment in
        /// force then. A root Oid with a moment looks at that moment.
        /// </summary>
        private int? MomentOf(IQuery2 query)
        {
            switch (query.MomentSlice)
            {
                case int moment:
                    return moment;
                case DateTime time:
                    return _store.MomentAt(time);
                default:
                    if (query.RootOid != null && query.RootOid.HasMoment)
                        return Convert.ToInt32(query.RootOid.Moment, CultureInfo.InvariantCulture);
                    return null;
            }
        }

        private IEnumerable<AssetView> Candidates(IQuery2 query, int? slice, bool historical, AssetView parent)
        {
            IEnumerable<AssetRecord> records;
            if (parent != null || query.RootOid != null)
            {
                var root = parent ?? _store.ViewOf(query.RootOid, slice);
                if (root == null)
                    return Enumerable.Empty<AssetView>();
                if (query.RootRelation.Name == "ID" && parent == null)
                    records = new[] { root.Record };
                else
                    records = Related(root, query.RootRelation, query.Recursive, slice).Select(view => view.Record);
            }
            else
            {
                records = _store.Records.Where(record => record.AssetType.Is(query.AssetType));
            }
            if (historical)
                return records.SelectMany(record => record.Versions.Select(version => new AssetView(_store, record, version, version.Moment)));
            return records.Select(record => record.VersionAt(slice) == null ? null : new AssetView(_store, record, record.VersionAt(slice), slice))
                .Where(view => view != null);
        }

        private IEnumerable<AssetView> Related(AssetView from, IAttributeDefinition relation, bool recursive, int? slice)
        {
            var seen = new HashSet<int>();
            var pending = new Queue<AssetView>(new[] { from });
            while (pending.Count > 0)
            {
                foreach (Oid oid in AsList(pending.Dequeue().Read(relation)))
                {
                    var view = oid.IsNull ? null : _store.ViewOf(oid, slice);
                    if (view == null || !seen.Add(view.Record.Key))
                        continue;
                    yield return view;
                    if (recursive)
                        pending.Enqueue(view);
                }
            }
        }

        private List<AssetView> Select(IQuery2 query, IEnumerable<AssetView> candidates, bool historical)
        {
            var context = query.Context.Count > 0 ? query.Context.ToFilter(query.AssetType) : null;
            var rows = candidates
                .Where(view => query.ConsiderDeleted || view.State != AssetState.Deleted)
                .Where(view => Matches(view, query.Filter) && (context == null || Matches(view, context)))
                .Where(view => Matches(view, query.Filter2, query.FilterContext) != false)
                .Where(view => query.Find == null || Finds(view, query.Find))
                .ToList();
            rows.Sort(new ViewComparer(query.OrderBy));
            return rows;
        }

        private Asset Build(IQuery2 query, AssetView view, bool viewonly, Dictionary<AssetView, List<AssetView>> children)
        {
            var asset = new StandardAsset(view.Record.AssetType, view.Oid) { IsViewOnly = viewonly };
            var selection = query.Selection.Count > 0 ? (IEnumerable<IAttributeDefinition>)query.Selection : view.Record.AssetType.GetBasicAttributeDefinitions();
            foreach (var definition in selection)
                asset.LoadAttributeValue(definition, view.Read(definition));
            if (children != null && children.TryGetValue(view, out var below))
                below.ForEach(child => asset.Children.Add(Build(query, child, viewonly, children)));
            if (query.SubQuery != null)
            {
                var subquery = query.SubQuery;
                foreach (var child in Select(subquery, Candidates(subquery, view.Moment, false, view), false))
                    asset.Children.Add(Build(subquery, child, viewonly, null));
            }
            return asset;
        }

        /// <summary>
        /// Rows whose parent relation points at another row go below it; the rest are the top.
        /// </summary>
        private static IList<AssetView> Tree(List<AssetView> rows, IAttributeDefinition parentrelation, out Dictionary<AssetView, List<AssetView>> children)
        {
            children = new Dictionary<AssetView, List<AssetView>>();
            var byOid = rows.GroupBy(view => view.Oid.Momentless).ToDictionary(group => group.Key, group => group.First());
            var top = new List<AssetView>();
            foreach (var view in rows)
            {
                var parent = AsList(view.Read(parentrelation)).OfType<Oid>().FirstOrDefault();
                if (parent != null && byOid.TryGetValue(parent.Momentless, out var parentview) && parentview != view)
                {
                    if (!children.TryGetValue(parentview, out var list))
                        children.Add(parentview, list = new List<AssetView>());
                    list.Add(view);
                }
                else
                {
                    top.Add(view);
                }
            }
            return top;
        }

        private static bool Matches(AssetView view, QueryFilter filter)
        {
            foreach (QueryFilter.Term term in filter.Terms)
            {
                if (!Matches(view, term.Definition, OpType.Equal, term.Polarity, term.Values))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Null when no term applies, so an empty group does not decide anything.
        /// </summary>
        private static bool? Matches(AssetView view, IQueryFilterTerm term, FilterContext context)
        {
            switch (term.TermType)
            {
                case TermType.And:
                case TermType.Or:
                    var results = ((IQueryFilter)term).Terms.Select(child => Matches(view, child, context)).Where(result => result != null).ToList();
                    if (results.Count == 0)
                        return null;
                    return term.TermType == TermType.And ? results.All(result => result == true) : results.Any(result => result == true);
                case TermType.Attribute:
                    var attributeterm = (IAttributeTerm)term;
                    var values = (FilterValues)term;
                    var list = values.Values;
                    var polarity = values.Polarity;
                    if (attributeterm.Params != null && attributeterm.Params.Count > 0)
                    {
                        var resolved = FilterContextResolver.ResolveValues(list ?? new ArrayList(), attributeterm.Params, attributeterm.Definition, context);
                        list = resolved == null ? new ArrayList { view.Oid.Momentless } : new ArrayList(resolved.Cast<object>().ToList());
                        if (list.Count == 0)
                            return null;
                        polarity ^= FilterContextResolver.ReversesPolarity(attributeterm.Params, context);
                    }
                    return Matches(view, attributeterm.Definition, attributeterm.OpType, polarity, attributeterm.OpType == OpType.Exists ? null : list);
                default:
                    throw new NotSupportedException("Unsupported filter term " + term.TermType);
            }
        }

        /// <summary>
        /// A null value list tests existence. Otherwise the term holds when any value of the
        /// attribute compares true with any filter value; false polarity negates that.
        /// </summary>
        private static bool Matches(AssetView view, IAttributeDefinition definition, OpType op, bool polarity, IList values)
        {
            var actual = AsList(view.Read(definition));
            if (values == null)
            {
                var exists = actual.Cast<object>().Any(value => !IsEmpty(value));
                return polarity ? exists : !exists;
            }
            if (actual.Count == 0)
                actual = new ArrayList { ((AttributeDefinition)definition).Empty };
            var wanted = values.Cast<object>().Select(value => Normalize(op == OpType.Like || op == OpType.LIKE || op == OpType.Contains ? value : definition.Coerce(value))).ToList();
            bool hit = actual.Cast<object>().Select(Normalize).Any(value => wanted.Any(other => Compare(op, value, other)));
            if (op == OpType.NotEqual)
                hit = !hit;
            return polarity ? hit : !hit;
        }

        private static bool Compare(OpType op, object value, object other)
        {
            switch (op)
            {
                case OpType.Equal:
                case OpType.NotEqual:
                case OpType.In:
                    return Equals(value, other);
                case OpType.Less:
                case OpType.LessThan:
                    return !IsEmpty(value) && ViewComparer.CompareValues(value, other) < 0;
                case OpType.LessThanOrEqual:
                    return !IsEmpty(value) && ViewComparer.CompareValues(value, other) <= 0;
                case OpType.Greater:
                case OpType.GreaterThan:
                    return !IsEmpty(value) && ViewComparer.CompareValues(value, other) > 0;
                case OpType.GreaterThanOrEqual:
                    return !IsEmpty(value) && ViewComparer.CompareValues(value, other) >= 0;
                case OpType.Like:
                case OpType.LIKE:
                case OpType.Contains:
                    return !IsEmpty(value) && Like(value.ToString(), Convert.ToString(other, CultureInfo.InvariantCulture));
                default:
                    throw new NotSupportedException("Unsupported filter operator " + op);
            }
        }

        /// <summary>
        /// Case-insensitive; "*" and "%" are wildcards, and a pattern without them matches anywhere.
        /// </summary>
        private static bool Like(string value, string pattern)
        {
            if (pattern.IndexOfAny(new[] { '*', '%' }) < 0)
                return value.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0;
            var regex = "^" + Regex.Escape(pattern).Replace("\\*", ".*").Replace("%", ".*") + "$";
            return Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }

        /// <summary>
        /// Every search word (quotes, "AND" and the trailing "*" of a fuzzy find aside) must be found
        /// in one of the fields.
        /// </summary>
        private static bool Finds(AssetView view, QueryFind find)
        {
            var words = (find.Value ?? "").Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(word => word != "AND")
                .Select(word => word.Trim('"').TrimEnd('*'))
                .Where(word => word.Length > 0);
            return words.All(word => find.Fields.Any(field => AsList(view.Read(field)).Cast<object>()
                .Any(value => !IsEmpty(value) && value.ToString().IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0)));
        }

        private static object Normalize(object value) => value is Oid oid ? oid.Momentless : value;

        internal static bool IsEmpty(object value) => value == null || value == DB.Null || (value is Oid oid && oid.IsNull);

        private static IList AsList(object value) => value as IList ?? new ArrayList { value };

        /// <summary>
        /// By the order terms, empty values first; then by key and moment so the order is stable.
        /// </summary>
        private class ViewComparer : IComparer<AssetView>
        {
            private readonly OrderBy _order;

            public ViewComparer(OrderBy order)
            {
                _order = order;
            }

            public int Compare(AssetView x, AssetView y)
            {
                for (int i = 0; i < _order.Count; i++)
                {
                    var definition = _order[i].AttributeDefinition;
                    int result = CompareValues(First(x.Read(definition)), First(y.Read(definition)));
                    if (result != 0)
                        return _order[i].Direction == Order.Descending ? -result : result;
                }
                int key = x.Record.Key.CompareTo(y.Record.Key);
                return key != 0 ? key : x.Version.Moment.CompareTo(y.Version.Moment);
            }

            private static object First(object value) => value is IList list ? (list.Count > 0 ? list[0] : null) : value;

            public static int CompareValues(object a, object b)
            {
                if (IsEmpty(a) || IsEmpty(b))
                    return IsEmpty(a) ? (IsEmpty(b) ? 0 : -1) : 1;
                if (a is Oid oida && b is Oid oidb)
                    return Convert.ToInt32(oida.Key, CultureInfo.InvariantCulture).CompareTo(Convert.ToInt32(oidb.Key, CultureInfo.InvariantCulture));
                if (a is string texta && b is string textb)
                    return string.Compare(texta, textb, StringComparison.OrdinalIgnoreCase);
                if (a.GetType() == b.GetType() && a is IComparable comparable)
                    return comparable.CompareTo(b);
                if (a is IConvertible && b is IConvertible)
                    return Convert.ToDouble(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(b, CultureInfo.InvariantCulture));
                return string.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
