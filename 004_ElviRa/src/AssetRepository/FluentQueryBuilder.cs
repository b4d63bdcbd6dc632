/*
 * Builds a retrieval query through chained calls that accumulate a source, selections, filters,
 * inclusion terms, paging and sorting. Nothing runs until Retrieve. Retrieve then turns the
 * accumulated state into a Query2 in GenerateQuery and passes it to the delegate supplied at
 * construction, which performs the actual fetch. Select, Filter and Include calls add to what
 * earlier calls stored. From, Page and Sort calls replace their earlier values.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using ElviRa.Extensions;
using ElviRa.Meta;

namespace ElviRa.AssetRepository
{
    public class FluentQueryBuilder<T> : IFluentQueryBuilder where T : class
    {
        private readonly IMetaModel _metaModel;
        private readonly List<object> _selections = new List<object>();
        private readonly List<string> _filterTokens = new List<string>();
        private readonly List<InclusionTerm> _includeTerms = new List<InclusionTerm>();
        private Paging _paging;
        private string _sorting;
        /// <summary>
        /// The delegate that executes the finished query; the constructor rejects null so Retrieve
        /// can always call it.
        /// </summary>
        private readonly Func<T, IList<IAssetBase>> _executeRetrieve;

        /// <summary>
        /// Remains empty until From is called; GenerateQuery interprets it either as an Oid token
        /// or as an asset type name.
        /// </summary>
        private string _assetSource = string.Empty;

        public FluentQueryBuilder(IMetaModel metaModel, Func<T, IList<IAssetBase>> executeRetrieve)
        {
            if (executeRetrieve == null)
            {
                throw new ArgumentNullException("executeRetrieve");
            }

            _metaModel = metaModel;
            _executeRetrieve = executeRetrieve;
        }

        public IFluentQueryBuilder From(object assetSource)
        {
            if (assetSource == null) 
            {
                throw new ArgumentNullException("assetSource");
            }

            // The source may be any object, and its ToString text is what gets stored. An object
            // whose text is blank is rejected here rather than failing later when the query is
            // generated.
            var assetSourceStr = assetSource.ToString();
            if(string.IsNullOrWhiteSpace(assetSourceStr)) 
            {
                throw new ArgumentNullException("assetSource", "assetSource.ToString() must return a non-empty string");
            }

            _assetSource = assetSourceStr;

            return this;
        }

        public IFluentQueryBuilder Select(params object[] selections)
        {
            if (selections == null)
            {
                throw new ArgumentNullException("selections");
            }

            // Selections are appended, so Select("Name") followed by Select("Number") selects
            // both.
            _selections.AddRange(selections);

            return this;
        }

        public IFluentQueryBuilder Filter(params string[] filterTokens)
        {
            if (filterTokens == null)
            {
                throw new ArgumentNullException("filterTokens");
            }

            _filterTokens.AddRange(filterTokens);

            return this;
        }

        public IFluentQueryBuilder Include(string attributeName, object value)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentNullException("attributeName", "attributeName must be a not null and non-empty string");
            }

            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            // Create Oid values for any Oid tokens that were passed in
            var valueForInclusion = GetInclusionValue(value);

            _includeTerms.Add(new InclusionTerm
            {
                AttributeName = attributeName,
                Value = valueForInclusion
            });

            return this;
        }

        public IList<IAssetBase> Retrieve()
        {
            var query = GenerateQuery();
            return _executeRetrieve(query);
        }

        protected T GenerateQuery()
        {
            Oid assetSourceOid;
            IAssetType assetType;
            Query2 queryObj;
            // If the source parses as an Oid token, the query is scoped to that single asset and
            // takes its asset type from the Oid; otherwise the source is looked up as an asset
            // type name.
            if (Oid.TryFromToken(_assetSource, _metaModel, out assetSourceOid))
            {
                assetType = assetSourceOid.AssetType;
                queryObj = new Query2(assetSourceOid);
            }
            else
            {
                assetType = _metaModel.GetAssetType(_assetSource);
                queryObj = new Query2(assetType);
            }

            if (_selections.Any())
            {
                // All selections are joined into one comma-separated token, for example "Name" and
                // "Number" become "Name,Number", and resolved against the asset type.
                var selectionStr = string.Join(",", _selections);
                queryObj.Selection = new AttributeSelection(selectionStr, assetType);
            }

            foreach (var filterToken in _filterTokens)
            {
                // Each stored filter token is applied in the order it was added.
                queryObj.Filter2.FromToken(filterToken, assetType);
            }

            foreach (var includeTerm in _includeTerms)
            {
                queryObj.Include(assetType.GetAttributeDefinition(includeTerm.AttributeName), includeTerm.Value);
            }

            if (_paging != null)
            {
                queryObj.Paging = _paging;
                // Setting paging also asks the query for the total count.
                queryObj.NeedTotal = true;
            }

            if (_sorting != null)
            {
                try
                {
                    // If the sort token cannot be parsed, the exception is written to the console
                    // and the query continues without an OrderBy.
                    queryObj.OrderBy = OrderBy.FromToken(_sorting, assetType);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Problem with setting query.OrderBy =" + ex);
                }
            }

            // T must be a reference type that Query2 converts to, such as the IQuery2 used by
            // AssetRepository; for any other T, this returns null.
            return queryObj as T;
        }

        public IFluentQueryBuilder Page(int size, int start = 0)
        {
            // Note the argument order: Paging takes start first, so Page(10, 20) creates
            // Paging(20, 10).
            _paging = new Paging(start, size);

            return this;
        }

        public IFluentQueryBuilder Sort(string attributeName)
        {
            // Only the most recent Sort call is kept.
            _sorting = attributeName;
            return this;
        }

        /// <summary>
        /// Normalises an inclusion value to Oids. A list of Oid or a single Oid is passed through
        /// unchanged. A list of strings becomes a List&lt;Oid&gt;, and a single string becomes one
        /// Oid. Anything else throws ArgumentException.
        /// </summary>
        private object GetInclusionValue(object value)
        {
            object valueForInclusion = value;
            if (value.IsList())
            {
                // Only the first generic argument of the list's runtime type decides the
                // conversion.
                var typeParam = value.GetType().GetGenericArguments()[0];

                if (typeParam == typeof(Oid))
                {
                    valueForInclusion = value;
                }
                else if (typeParam == typeof(string))
                {
                    valueForInclusion = (value as IList<string>).Select(x => Oid.FromToken(x, _metaModel)).ToList();
                }
                else
                {
                    throw new ArgumentException("List type must be Oid or string", "value");
                }
            }
            else if (value is Oid)
            {
                valueForInclusion = value;
            }
            else if (value is string)
            {
                valueForInclusion = Oid.FromToken((string)value, _metaModel);
            }
            else
            {
                throw new ArgumentException("Value must be Oid or string", "value");
            }
            return valueForInclusion;
        }
    }
}
