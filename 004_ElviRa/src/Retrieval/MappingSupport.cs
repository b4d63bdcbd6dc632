/*
 * Builds typed retrievals of assets: MappingBuilder reads a DTO type's [AssetType], [Oid] and
 * [AttributeDefinition] attributes and turns them into a mapping that creates one instance per Oid
 * and registers one Map call per marked property. AutoMapHelper does the reflection once per DTO
 * type and keeps the results in static fields for later calls. MapConversionHelper picks a
 * converter for each target property type, treating null, DB.Null and null Oids alike as empty.
 * MappingFilter writes filter terms into a QueryFilterTerm group, and Skipper returns the mapping
 * it wraps without changing it. ValidValuesHelper fills a relation's valid-values token with an
 * asset's values, and MarkAsUTC sets the kind of dates to UTC.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using ElviRa.Meta;

namespace ElviRa.Retrieval {
    /// <summary>
    /// A read-only lookup by key; ValidValuesHelper resolves the names in a valid-values token
    /// through it.
    /// </summary>
    public interface IMap<K, V> {
        V this[K key] { get; }
    }

    public interface IMappingDataSource {
        IEnumerable<IAttributeDefinition> GetSelection(IAssetType assetType);
        object GetValue(Asset asset);
    }

    public interface IMappingBuilder {
        /// <summary>
        /// A mapping onto T for the asset type its [AssetType] names, with every [AttributeDefinition]
        /// property mapped.
        /// </summary>
        IMapping<T> For<T>();
        /// <summary>
        /// The same mapping for an asset type given by its token, whether or not T carries
        /// [AssetType].
        /// </summary>
        IMapping<T> For<T>(string assetType);
    }

    public interface IMappingIntermediate<T> {
        IMapping<T> Where(string attributeName, object value);
        IMapping<T> WhereNot(string attributeName, object value);
        IMapping<T> WhereExists(string attributeName);
        IMapping<T> WhereNotExists(string attributeName);
        IMapping<T> Where(Action<IMappingFilter<T>> filterMucking);
        IMapping<T> OrderBy(string attributeDefinitionName);
    }

    public interface IMapping<T> : IMappingIntermediate<T> {
        IMapping<T> Map(IMappingDataSource dataSource, Action<T, object> mapAction);
        IMapping<T> Map<V>(IMappingDataSource dataSource, Action<T, V> mapAction);
        IMapping<T> Map(string attributeDefinitionName, Action<T, object> mapAction);
        IMapping<T> Map<V>(string attributeDefinitionName, Action<T, V> mapAction);
        IMapping<T> ConsiderDeleted();
        IMapping<T> ConsiderActivityStream(bool hasMoment);
        IMapping<T> ExcludeTotalCount();
        IMapping<T> IncludeTotalCount();
        T Retrieve(string oidToken);
        IList<T> Retrieve();
        PagedResult<T> RetrievePagedResult();
        IMapping<T> WithinScopes(IEnumerable<Oid> oids);
        IMapping<T> WithinScopes(string scopeRelation, IEnumerable<Oid> oids);
        IMapping<T> WithinScopes(IEnumerable<string> scopeRelations, IEnumerable<Oid> oids);
        IMapping<T> OrderBy(string attributeDefinitionName, Order order);
        T New(string contextOidToken);
        IMapping<T> TreeBy(string parentRelationName, bool provideRootsOnly, Action<T, T, int> visitItem);
        IMapping<T> ValidValuesFor<D>(string relationToken, D dto);
        IMapping<T> ValidValuesFor(string relationToken, string oidToken);
        IMappingIntermediate<T> If(bool condition);
        T From(Asset asset);
        IMapping<T> WhereNotClosed();
        IMapping<T> WhereNotDead();
        IMapping<T> WhereDeleted();
        IMapping<T> WhereLess(string attributeName, object value);
        IMapping<T> WhereMore(string attributeName, object value);
        IMapping<T> IncludeDeleted();
        IMapping<T> Paging(int start, int size);
        IMapping<T> Find(string queryText);
        IMapping<T> Find(string attributeName, string queryText);
        IMapping<T> Find(IEnumerable<string> attributeNames, string queryText);
        IMapping<T> FuzzyFind(string queryText);
        IMapping<T> FuzzyFind(string attributeName, string queryText);
        IMapping<T> FuzzyFind(IEnumerable<string> attributeNames, string queryText);
        IMapping<T> Each(Action<T> initializer);
        IMapping<T> WithFilterContext(string key, object value);
        IMapping<T> Filter2Token(string token);
        IMapping<T> WithCustomQueryModification(Action<IQuery2> modifyQuery);
        IMapping<T> AsOf(object moment);
    }

    /// <summary>
    /// Adds terms to one group of a query's filter; Or() gives an or-group to add alternatives to.
    /// </summary>
    public interface IMappingFilter<T> {
        IMappingFilter<T> Or();
        IMappingFilter<T> Where(string attributeName, object value);
        IMappingFilter<T> OrWhere(string attributeName, object value);
        IMappingFilter<T> WhereNotExists(string attributeName);
    }

    /// <summary>
    /// Wraps one QueryFilterTerm group; Where and WhereNotExists add their terms to that group,
    /// resolving each attribute name against the asset type on every call.
    /// </summary>
    public class MappingFilter<T> : IMappingFilter<T> {
        private readonly QueryFilterTerm _filter;
        private readonly IAssetType _assetType;

        public MappingFilter(QueryFilterTerm filter, IAssetType assetType) {
            _filter = filter;
            _assetType = assetType;
        }

        public IMappingFilter<T> Or() {
            // An or-group reuses this wrapper, so OrWhere calls add to one group:
            // f.Or().Where(a).OrWhere(b) puts a and b in the same group, because the second Or()
            // finds TermType.Or. Otherwise a new wrapper over _filter.Or() is returned, and this
            // wrapper still writes to its own group.
            return _filter.TermType == TermType.Or ? this : new MappingFilter<T>(_filter.Or(), _assetType);
        }

        public IMappingFilter<T> Where(string attributeName, object value) {
            _filter.AddOperatorTerm(OpType.Equal, true, _assetType.GetAttributeDefinition(attributeName), value);
            return this;
        }

        public IMappingFilter<T> OrWhere(string attributeName, object value) {
            // Returns the or-group wrapper, so calls chained on the result also go to the
            // or-group.
            return Or().Where(attributeName, value);
        }

        public IMappingFilter<T> WhereNotExists(string attributeName) {
            // False is passed to AddExistsTerm for this not-exists test.
            _filter.AddExistsTerm(false, _assetType.GetAttributeDefinition(attributeName));
            return this;
        }
    }

    /// <summary>
    /// What If(false) chains into: every call is dropped and the mapping goes on unchanged.
    /// </summary>
    public class Skipper<T> : IMappingIntermediate<T> {
        /// <summary>
        /// Every member ignores its arguments and returns this mapping, so the call after If(false)
        /// adds nothing.
        /// </summary>
        private readonly IMapping<T> _mapping;

        public Skipper(IMapping<T> mapping) {
            _mapping = mapping;
        }

        public IMapping<T> Where(string attributeName, object value) => _mapping;
        public IMapping<T> WhereNot(string attributeName, object value) => _mapping;
        public IMapping<T> WhereExists(string attributeName) => _mapping;
        public IMapping<T> WhereNotExists(string attributeName) => _mapping;
        public IMapping<T> Where(Action<IMappingFilter<T>> filterMucking) => _mapping;
        public IMapping<T> OrderBy(string attributeDefinitionName) => _mapping;
    }

    public class PagedResult<T> {
        public IList<T> Rows { get; set; }
        public int Total { get; set; }
        public int Size { get; set; }
        public int Start { get; set; }
    }

    /// <summary>
    /// Token is what For&lt;T&gt;() passes on as the asset type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class AssetTypeAttribute : Attribute {
        public AssetTypeAttribute(string token) {
            Token = token;
        }

        public string Token { get; }
    }

    /// <summary>
    /// Maps the property from the attribute (or path) named, by default the property's own name.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class AttributeDefinitionAttribute : Attribute {
        /// <summary>
        /// Without a name, AutoMapHelper maps the property from the attribute with the property's
        /// own name.
        /// </summary>
        public AttributeDefinitionAttribute() {
        }

        public AttributeDefinitionAttribute(string name) {
            Name = name;
        }

        public string Name { get; }
    }

    /// <summary>
    /// The property that receives the asset's Oid token.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class OidAttribute : Attribute {
    }

    /// <summary>
    /// Builds mappings over the services given; BackdoorMappingBuilder gives it the system's.
    /// </summary>
    public class MappingBuilder : IMappingBuilder {
        private readonly IRetrieveData _retriever;
        private readonly IMetaModel _meta;

        public MappingBuilder(IRetrieveData retriever, IMetaModel meta) {
            _retriever = retriever;
            _meta = meta;
        }

        public IMapping<T> For<T>() {
            // A type without [AssetType] throws ArgumentException.
            var assetType = typeof(T).GetCustomAttribute<AssetTypeAttribute>()
                ?? throw new ArgumentException(typeof(T).FullName + " names no asset type", "T");
            return For<T>(assetType.Token);
        }

        public IMapping<T> For<T>(string assetType) {
            var oidProperty = AutoMapHelper<T>.OidProperty;
            // The factory makes each item with T's parameterless constructor and, when T has an
            // [Oid] property, sets it to the oid converted to that property's type: the Token for
            // a string property, the Oid itself for an Oid property. Without such a property the
            // ?. skips the assignment.
            IMapping<T> mapping = new Mapping<T>(assetType, _retriever, _meta, oid => {
                var item = Activator.CreateInstance<T>();
                oidProperty?.SetValue(item, MapConversionHelper.GetTypeConversion(oidProperty.PropertyType)(oid));
                return item;
            });
            // Map returns a mapping, so the result is reassigned and each later Map call goes to
            // the mapping returned before it.
            foreach (var mapped in AutoMapHelper<T>.Mapped) {
                var assigner = new PropertyAssigner<T>(mapped.Key);
                mapping = mapping.Map(mapped.Value, assigner.Set);
            }
            return mapping;
        }
    }

    /// <summary>
    /// The [Oid] and [AttributeDefinition] properties of a DTO type.
    /// </summary>
    public static class AutoMapHelper<D> {
        /// <summary>
        /// Fields of a static generic class are set once for each D on first use, so the reflection
        /// runs once per DTO type; only the first [Oid] property found counts.
        /// </summary>
        internal static readonly PropertyInfo OidProperty =
            typeof(D).GetProperties().FirstOrDefault(property => property.IsDefined(typeof(OidAttribute), true));

        /// <summary>
        /// Pairs each [AttributeDefinition] property with the attribute to map it from:
        /// [AttributeDefinition("Owner.Name")] on OwnerName maps from "Owner.Name", and a bare
        /// [AttributeDefinition] on Title maps from "Title". Properties without the attribute are
        /// left out.
        /// </summary>
        internal static readonly IList<KeyValuePair<PropertyInfo, string>> Mapped = typeof(D).GetProperties()
            .Select(property => new KeyValuePair<PropertyInfo, AttributeDefinitionAttribute>(property, property.GetCustomAttribute<AttributeDefinitionAttribute>(true)))
            .Where(entry => entry.Value != null)
            .Select(entry => new KeyValuePair<PropertyInfo, string>(entry.Key, entry.Value.Name ?? entry.Key.Name))
            .ToList();

        /// <summary>
        /// The DTO's own Oid token.
        /// </summary>
        public static string GetOid(D dto) {
            // Null when D has no [Oid] property.
            return OidProperty == null ? null : AsToken(OidProperty.GetValue(dto));
        }

        /// <summary>
        /// The token held by the property mapped from the named attribute.
        /// </summary>
        public static string GetOid(D dto, string key) {
            // Looks up by mapped attribute name, not property name; the first match wins, and no
            // match leaves Key null, which throws.
            var property = Mapped.FirstOrDefault(entry => entry.Value == key).Key
                ?? throw new ArgumentException(typeof(D).FullName + " maps no attribute " + key, "key");
            return AsToken(property.GetValue(dto));
        }

        /// <summary>
        /// An Oid gives its Token, a string passes through, and any other value gives null.
        /// </summary>
        private static string AsToken(object value) => value is Oid oid ? oid.Token : value as string;
    }

    /// <summary>
    /// Converts attribute values to the type of the property they are assigned to.
    /// </summary>
    public static class MapConversionHelper {
        /// <summary>
        /// Checks run in order, so string and Oid are handled before the general cases: nullable,
        /// string, Oid, enum, other value types, generic collections, then everything else.
        /// </summary>
        public static Func<object, object> GetTypeConversion(Type type) {
            var nullable = Nullable.GetUnderlyingType(type);
            // Nullable<U> converts empty values to null and the rest as U: int? from DB.Null gives
            // null, and from 5L gives 5.
            if (nullable != null) {
                var inner = GetTypeConversion(nullable);
                return value => IsNull(value) ? null : inner(value);
            }
            // A null Oid gives Oid.Null.Token and other empty values null; a list becomes its
            // items' text joined by commas, with Oids as their tokens.
            if (type == typeof(string))
                return value => IsNull(value) ? (value is Oid ? Oid.Null.Token : null)
                    : value is IList list ? string.Join(",", list.Cast<object>().Select(AsText)) : AsText(value);
            if (type == typeof(Oid))
                return value => IsNull(value) ? Oid.Null : (Oid)value;
            if (type.IsEnum)
                return value => IsNull(value) ? Activator.CreateInstance(type) : value is string text ? Enum.Parse(type, text, true) : Enum.ToObject(type, value);
            if (type.IsValueType)
                return value => IsNull(value) ? Activator.CreateInstance(type) : Convert.ChangeType(value is Oid oid ? oid.Key : value, type, CultureInfo.InvariantCulture);
            // String is an IEnumerable but was handled above. The element converter comes from the
            // first generic argument, the result is always a new List of that element type, and a
            // value that is not an IList becomes a one-item list, so null gives a list holding one
            // converted null.
            if (type != typeof(object) && typeof(IEnumerable).IsAssignableFrom(type) && type.IsGenericType) {
                var element = type.GetGenericArguments()[0];
                var convert = GetTypeConversion(element);
                return value => {
                    var result = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(element));
                    foreach (var item in value as IList ?? new[] { value })
                        result.Add(convert(item));
                    return result;
                };
            }
            // Any other type passes the value through, turning only DB.Null into null.
            return value => value == DB.Null ? null : value;
        }

        private static bool IsNull(object value) => value == null || value == DB.Null || (value is Oid oid && oid.IsNull);

        /// <summary>
        /// Convert.ToString gives an empty string for null.
        /// </summary>
        internal static string AsText(object value) => value is Oid oid ? oid.Token : Convert.ToString(value, CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// The filter that limits a relation to its valid values: the relation's valid-values token
    /// from the metamodel, with each "$name" replaced by the value the map gives for that name
    /// ("$" alone: the asset's own Oid).
    /// </summary>
    public static class ValidValuesHelper {
        public static string GetValidValuesFilter(IMap<string, string> values, IAttributeDefinition relation) {
            // The cast needs the concrete AttributeDefinition class; without a token there is no
            // filter and null is returned.
            var token = ((AttributeDefinition)relation).ValidValues;
            if (string.IsNullOrEmpty(token))
                return null;
            // Each "$" with the word characters and dots after it is replaced by values[name]:
            // "$Parent.Owner" looks up "Parent.Owner", and a bare "$" looks up the empty name.
            return System.Text.RegularExpressions.Regex.Replace(token, @"\$([\w.]*)", match => values[match.Groups[1].Value]);
        }

        public static string GetValidValuesFilter(Asset asset, IAttributeDefinition relation) {
            return GetValidValuesFilter(new AssetValueMap(asset), relation);
        }

        private class AssetValueMap : IMap<string, string> {
            private readonly Asset _asset;

            public AssetValueMap(Asset asset) {
                _asset = asset;
            }

            /// <summary>
            /// The empty name gives the asset's Oid without its moment; any other name reads that
            /// attribute and renders it with AsText.
            /// </summary>
            public string this[string key] => string.IsNullOrEmpty(key) ? _asset.Oid.Momentless.Token : MapConversionHelper.AsText(_asset.GetAttributeValue(key));
        }
    }
}

namespace ElviRa.Meta {
    /// <summary>
    /// Makes stored dates, which carry no kind, UTC.
    /// </summary>
    public class MarkAsUTC {
        /// <summary>
        /// One shared instance; Transform keeps no state.
        /// </summary>
        public static readonly MarkAsUTC Instance = new MarkAsUTC();

        public object Transform(object value) {
            // Only the kind changes, not the time: 10:00 Unspecified becomes 10:00 Utc. Values
            // that are not dates pass unchanged.
            return value is DateTime date ? DateTime.SpecifyKind(date, DateTimeKind.Utc) : value;
        }
    }
}
