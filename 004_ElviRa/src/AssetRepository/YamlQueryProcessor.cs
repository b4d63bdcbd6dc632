/*
 * Turns a multi-document YAML string into one Query2 per document and runs each query through the
 * retrieval service. Queries parses every document before any query runs, so a malformed later
 * document fails the whole call before anything is retrieved. Retrieve joins the assets of all
 * queries into one list, in document order. RetrieveRaw keeps one JSON array per document. ToQuery
 * reads the target first, because every attribute name after it is resolved on that target's asset
 * type.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ElviRa.AssetRepository.Helpers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository
{
    /// <summary>
    /// The YAML query language. Each document is one query:
    /// <code>
    /// from: Story            # an asset type, or an Oid token for that one asset
    /// select: [Name, Scope]  # attributes to read; by default the type's basic ones
    /// where:                 # attribute: value, or a list of values any of which matches
    ///   Scope: Scope:1001
    /// filter: ["Estimate&gt;'3'"]   # filter tokens, all of which must hold
    /// sort: [-Estimate, Name] # "-" sorts descending
    /// page: { start: 0, size: 10 }
    /// </code>
    /// </summary>
    public class YamlQueryProcessor : IProcessYamlQuery
    {
        private const string SelectKey = "select";
        private const string WhereKey = "where";
        private const string FilterKey = "filter";
        private const string SortKey = "sort";
        private const string PageKey = "page";

        private readonly IMetaModel _metaModel;
        private readonly IRetrieveData _services;

        public YamlQueryProcessor(IMetaModel metaModel, IRetrieveData services)
        {
            _metaModel = metaModel;
            _services = services;
        }

        public IEnumerable<object> Retrieve(string yaml)
        {
            // ToList runs every query now, not when the caller enumerates.
            return Queries(yaml).SelectMany(query => _services.Retrieve(query).Assets).ToList();
        }

        public string RetrieveRaw(string yaml)
        {
            var documents = new JArray();
            foreach (var query in Queries(yaml))
            {
                var assets = new JArray();
                foreach (var asset in _services.Retrieve(query).Assets)
                {
                    // Each asset becomes an object keyed by attribute name, with the momentless
                    // Oid token under "_oid".
                    var json = new JObject { ["_oid"] = asset.Oid.Momentless.Token };
                    foreach (var attribute in asset.Attributes)
                        json[attribute.Definition.Name] = AssetBase.ToJson(attribute.Value);
                    assets.Add(json);
                }
                documents.Add(assets);
            }
            // Compact output, for example [[{...},{...}],[]] for two documents where the second
            // matched nothing.
            return documents.ToString(Formatting.None);
        }

        private IEnumerable<Query2> Queries(string yaml)
        {
            // Each document's root must be a mapping; any other root fails the cast.
            return YamlHelper.GetYamlStream(yaml).Documents.Select(document => ToQuery((YamlMappingNode)document.RootNode)).ToList();
        }

        private Query2 ToQuery(YamlMappingNode node)
        {
            var from = node.GetChildNodeString(AssetRepositoryConstants.AssetQueryKey)
                ?? throw new FormatException("A query needs '" + AssetRepositoryConstants.AssetQueryKey + "'");
            // The target is read as one asset only when it parses as a non-null Oid token;
            // anything else is looked up as an asset type name.
            var query = Oid.TryFromToken(from, _metaModel, out var oid) && !oid.IsNull
                ? new Query2(oid) : new Query2(_metaModel.GetAssetType(from));
            var assetType = query.AssetType;

            foreach (var name in Values(node, SelectKey))
                query.Select(name);
            if (node.GetChildNode<YamlMappingNode>(WhereKey) is YamlMappingNode where)
            {
                foreach (var term in where.Children)
                    query.Filter.Include(assetType.GetAttributeDefinition(term.Key.ToString()), term.Value.GetScalarValuesFromNode(this).Cast<object>().ToList());
            }
            foreach (var token in Values(node, FilterKey))
                query.Filter2.FromToken(token, assetType);
            var sort = Values(node, SortKey).ToList();
            // Sort entries are joined into a single token, so [-Estimate, Name] becomes
            // "-Estimate,Name"; with no sort key the order is left unset.
            if (sort.Count > 0)
                query.OrderBy = OrderBy.FromToken(string.Join(",", sort), assetType);
            if (node.GetChildNode<YamlMappingNode>(PageKey) is YamlMappingNode page)
                query.Paging = new Paging(int.Parse(page.GetChildNodeString("start") ?? "0", CultureInfo.InvariantCulture),
                    int.Parse(page.GetChildNodeString("size") ?? int.MaxValue.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture));
            return query;
        }

        private static IEnumerable<string> Values(YamlMappingNode node, string key)
        {
            // A key that is absent yields an empty sequence, so the caller's loop adds nothing.
            return node.Children.TryGetValue(new YamlScalarNode(key), out var value) ? value.GetScalarValuesFromNode() : Enumerable.Empty<string>();
        }
    }
}
