/*
 * Offers a fluent way to build and run queries. QueryRunner starts a QueryInstance for an asset
 * type. Each of the instance's methods changes one Query2 that it holds and returns the same
 * instance, so calls can be chained. The query runs only when Assets, Into or the bool conversion
 * is read. The extension methods turn attribute definitions into include, exclude and range
 * criteria, coercing values through the definition first.
 */
using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.Querying {

    public class QueryRunner {
        private readonly IRetrieveData _dataRetriever;

        public QueryRunner(IRetrieveData dataRetriever) {
            _dataRetriever = dataRetriever;
        }

        public class QueryInstance {
            private readonly IRetrieveData _dataRetriever;
            private readonly Query2 _query;

            public QueryInstance(IAssetType assetType, IRetrieveData dataRetriever) {
                _dataRetriever = dataRetriever;
                _query = new Query2(assetType);
            }

            public QueryInstance Select(params IAttributeDefinition[] definitions) {
                _query.Selection.Add(definitions);
                return this;
            }

            public QueryInstance Historically() {
                _query.IsHistorical = true;
                return this;
            }

            public QueryInstance Where(Criterion criterion) {
                criterion.Apply(_query);
                return this;
            }

            public QueryInstance OrderBy(IAttributeDefinition definition) {
                // Sorting here is always ascending, and each definition is applied through
                // MajorSort to whatever ordering the query already has.
                _query.OrderBy = _query.OrderBy.MajorSort(definition, Order.Ascending);
                return this;
            }

            /// <summary>
            /// Runs the query anew on every read with no caching, so reading Assets twice retrieves
            /// twice.
            /// </summary>
            public AssetList Assets { get { return _dataRetriever.Retrieve(_query).Assets; } }

            /// <summary>
            /// Lazy: the query runs only when enumeration starts, and each asset gets a fresh T
            /// that the caller's action fills in.
            /// </summary>
            public IEnumerable<T> Into<T>(Action<Asset, T> initialize) where T : new() {
                foreach(var asset in Assets) {
                    var result = new T();
                    initialize(asset, result);
                    yield return result;
                }
            }

            public QueryInstance WithContext(string context, object value) {
                _query.FilterContext.Add(context, value);
                return this;
            }

            /// <summary>
            /// Lets an instance be used as a condition; reading it runs the query and gives true
            /// when at least one asset comes back.
            /// </summary>
            public static implicit operator bool(QueryInstance instance) {
                return instance.Assets.Count > 0;
            }
        }

        public QueryInstance Select(params IAttributeDefinition[] definitions) {
            // The asset type is taken from the first definition, so an empty array throws on
            // definitions[0].
            return new QueryInstance(definitions[0].AssetType, _dataRetriever).Select(definitions);
        }

        public QueryInstance DoesExist(Oid oid) {
            var assetType = oid.AssetType;
            // The cast picks the object overload of Includes, so the Oid is coerced as one value
            // rather than matched to the string or sequence overload.
            return new QueryInstance(assetType, _dataRetriever).Where(assetType.IDAttribute.Includes((object)oid));
        }
    }

    public static class QueryRunnerExtensions {
        public static Criterion IsNotNull(this IAttributeDefinition definition) {
            // DB.Null is excluded as it is, without coercion.
            return new ExcludeCriterion(definition, DB.Null);
        }

        public static Criterion Includes(this IAttributeDefinition definition, object value) {
            return new IncludeCriterion(definition, definition.Coerce(value));
        }

        public static Criterion Includes(this IAttributeDefinition definition, IEnumerable value) {
            // Each item is coerced on its own and collected into a list, so the criterion holds a
            // materialized list rather than a lazy sequence.
            return new IncludeCriterion(definition, value.Cast<object>().Select(item => definition.Coerce(item)).ToList());
        }

        /// <summary>
        /// A string is also an IEnumerable, so without this overload a string argument would bind
        /// to the sequence overload and be coerced character by character.
        /// </summary>
        public static Criterion Includes(this IAttributeDefinition definition, string value) {
            return new IncludeCriterion(definition, definition.Coerce(value));
        }

        public static Criterion Excludes(this IAttributeDefinition definition, object value) {
            return new ExcludeCriterion(definition, definition.Coerce(value));
        }

        public static Criterion Excludes(this IAttributeDefinition definition, IEnumerable value) {
            return new ExcludeCriterion(definition, value.Cast<object>().Select(item => definition.Coerce(item)).ToList());
        }

        public static Criterion Excludes(this IAttributeDefinition definition, string value) {
            return new ExcludeCriterion(definition, definition.Coerce(value));
        }

        public static Criterion LessThanOrEqualTo(this IAttributeDefinition definition, object value) {
            return new LessThanOrEqualTo(definition, definition.Coerce(value));
        }

        public static Criterion GreaterThanOrEqualTo(this IAttributeDefinition definition, object value) {
            return new GreaterThanOrEqualTo(definition, definition.Coerce(value));
        }
    }
}
