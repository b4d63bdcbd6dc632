/*
 * Turns a multi-document YAML stream into created assets, one per document, and declares the
 * result types reported for bulk commands. Process walks the documents in order and skips those
 * holding only the config key. Each other document becomes a new asset whose scalar values,
 * literal references and queried references are set in three passes before the repository creates
 * it. When a document carries an alias, the alias is mapped to the new Oid token in the shared
 * AliasDict, so later documents in the same stream can refer to earlier ones by alias. The summary
 * class gathers per-action counts and timing and can write the positive counts to a transaction
 * trace.
 */
namespace ElviRa.AssetRepository.Bulk
{
    using YamlDotNet.RepresentationModel;
    using ElviRa.AssetRepository.Helpers;
    using ElviRa.Utility.Extensions;
    using System;
    using System.Linq;
    using System.Collections.Generic;

    internal static class ProcessAssetCreateCommands
    {
        public static CommandResult Process(IAssetRepository assetRepository, YamlStream stream, AliasDict aliasDict,
            IProcessYamlQuery processYamlQuery)
        {
            try
            {
                // Documents are handled in stream order, which matters because an alias can only
                // be resolved after the document that defines it has been created.
                var assetNodes = GetRootAssetNodes(stream.Documents);
                var oidTokens = new List<string>();

                foreach (var assetNode in assetNodes)
                {
                    var newAsset = CreateNewAsset(assetRepository, assetNode, aliasDict, processYamlQuery);
                    // Config-only documents produce null and contribute no token.
                    if (newAsset == null)
                        continue;

                    var createdAsset = assetRepository.Create(newAsset);
                    var oidToken = createdAsset.OidToken;

                    oidTokens.Add(oidToken);
                    if (assetNode.IsAliased())
                    {
                        var alias = assetNode.GetAlias();
                        // Recording the alias after Create is what lets GetAliasedValueOrDefault
                        // substitute this token in later documents; a reference to an alias
                        // defined further down the stream is left as literal text.
                        aliasDict.Add(alias, oidToken);
                    }
                }
                // Only the first created token is reported. If no asset was created, indexing the
                // empty list throws, and the catch below turns that into a failed result.
                return CommandResult.Succeeded(oidTokens[0]);
            }
            catch (Exception ex)
            {
                // Any exception, from parsing, alias lookup or the repository, stops processing at
                // that document and is returned as a failure instead of propagating; assets
                // created for earlier documents are not undone here.
                return CommandResult.Failed(ex);
            }
        }

        private static IAssetBase CreateNewAsset(IAssetRepository assetRepository, YamlMappingNode assetRootNode,
            AliasDict aliasDict, IProcessYamlQuery processYamlQuery)
        {
            if (IsConfigCommand(assetRootNode))
            {
                return null;
            }

            var attributesMapping = GetAttributesMapping(assetRootNode);
            // For an aliased document the asset type is read from the nested mapping, one level
            // below the alias key.
            var assetType = attributesMapping.GetChildNodeString(AssetRepositoryConstants.AssetTypeKey);

            var newAsset = assetRepository.New(assetType, null);

            SetAssetAttributes(newAsset, attributesMapping, aliasDict, processYamlQuery);

            return newAsset;
        }

        private static bool IsConfigCommand(YamlMappingNode assetRootNode)
        {
            // A document counts as a config command only when the config key is its sole entry; a
            // config key beside other entries is processed as an asset.
            return assetRootNode.Children.Count == 1 && assetRootNode.MapContainsKey(AssetRepositoryConstants.ConfigKey);
        }

        private static void SetAssetAttributes(IAssetBase asset, YamlMappingNode assetRootNode,
            AliasDict aliasDict, IProcessYamlQuery processYamlQuery)
        {
            // The three passes split entries by the kind of their value, either scalar, sequence
            // or nested mapping, so an entry is handled by at most one pass.
            var attributes = assetRootNode.FilterMappingNode(AssetRepositoryConstants.AssetTypeKey);

            SetAssetScalarAttributes(asset, aliasDict, attributes);
            SetAssetRelationshipLiteralReferenceAttributes(asset, aliasDict, attributes);
            SetAssetRelationshipQueriedReferenceAttributes(asset, aliasDict, attributes, processYamlQuery);
        }

        private static void SetAssetScalarAttributes(IAssetBase asset, AliasDict aliasDict, YamlMappingNode attributes)
        {
            foreach (var attribute in GetChildrenOfType<YamlScalarNode>(attributes.Children))
            {
                SetAssetScalarAttribute(asset, attribute, aliasDict);
            }
        }

        private static void SetAssetScalarAttribute(IAssetBase asset, KeyValuePair<YamlNode, YamlNode> attribute,
            AliasDict aliasDict)
        {
            var attributeName = ((YamlScalarNode) attribute.Key).Value;
            // Both key and value must be scalars. The value goes through the alias table, so an
            // alias written as a scalar becomes the Oid token of an earlier document.
            var attributeValue = ((YamlScalarNode) attribute.Value).Value;
                
            attributeValue = GetAliasedValueOrDefault(attributeValue, aliasDict);

            asset[attributeName] = attributeValue;
        }

        private static void SetAssetRelationshipLiteralReferenceAttributes(IAssetBase asset, AliasDict aliasDict,
            YamlMappingNode attributes)
        {
            foreach (var node in GetChildrenOfType<YamlSequenceNode>(attributes.Children))
            {
                // Each sequence item must be a scalar, since the cast throws for nested sequences
                // or mappings; each resolved item becomes a separate related-asset reference under
                // the sequence's key.
                foreach (var n in ((YamlSequenceNode)node.Value))
                {
                    var attributeValue = ((YamlScalarNode)n).Value;
                    attributeValue = GetAliasedValueOrDefault(attributeValue, aliasDict);
                    asset.AddRelatedAssetByReference(node.Key.ToString(), attributeValue);
                }
            }
        }

        private static void SetAssetRelationshipQueriedReferenceAttributes(IAssetBase asset, AliasDict aliasDict,
            YamlMappingNode attributes, IProcessYamlQuery processYamlQuery)
        {
            foreach (var node in GetChildrenOfType<YamlMappingNode>(attributes.Children))
            {
                // Nested mappings are expanded through processYamlQuery into scalar values, which
                // are added as references without alias substitution.
                var values = node.Value.GetScalarValuesFromNode(processYamlQuery);
                foreach (var value in values)
                {
                    asset.AddRelatedAssetByReference(node.Key.ToString(), value);
                }
            }
        }

        private static IEnumerable<KeyValuePair<YamlNode, YamlNode>> GetChildrenOfType<T>(
                IDictionary<YamlNode, YamlNode> nodes)
        {
            // Filters by the runtime type of the value and keeps the key, so callers still know
            // the attribute name.
            return nodes.Where(n => n.Value is T);
        }

        private static IEnumerable<YamlMappingNode> GetRootAssetNodes(IEnumerable<YamlDocument> documents)
        {
            // A document whose root is not a mapping yields null here; the first member access on
            // it in IsConfigCommand then throws, and Process reports that as a failure.
            return documents.Select(d => d.RootNode as YamlMappingNode);
        }

        private static YamlMappingNode GetAttributesMapping(YamlMappingNode node)
        {
            // An aliased document has the form alias: mapping, so its attributes are the value of
            // its first entry; otherwise the document mapping is itself the attribute mapping.
            if (!node.IsAliased()) return node;
            return node.Children.First().Value as YamlMappingNode;
        }

        private static string GetAliasedValueOrDefault(string value, AliasDict aliasDict)
        {
            // Substitution needs both the alias prefix and a recorded alias. A prefixed value
            // whose alias was never recorded passes through as literal text, as does any value
            // without the prefix.
            if (value.StartsWithOrdinal(AssetRepositoryConstants.AliasPrefix) && aliasDict.ContainsKey(value))
            {
                value = aliasDict[value];
            }
            return value;
        }
    }

    /// <summary>
    /// Count starts at -1, which the trace handles like zero because it only logs positive counts.
    /// </summary>
    public class ProcessBulkCommandActionResult
    {
        public int Count { get; set; } = -1;
    }

    public class ProcessBulkCommandFailuresResult : ProcessBulkCommandActionResult
    {
        public IList<Object> Commands { get; set; } = new List<Object>();
    }

    internal class ProcessBulkCommandFullResult : ProcessBulkCommandActionResult
    {
        public IList<string> OidTokens { get; set; } = new List<string>();
    }

    public class ProcessBulkCommandQueryResult : ProcessBulkCommandActionResult
    {
        public ProcessBulkCommandQueryResult() { }

        /// <summary>
        /// An empty list of result sets leaves Count at -1.
        /// </summary>
        public ProcessBulkCommandQueryResult(IList<IEnumerable<Object>> resultSets)
        {
            foreach (var resultSet in resultSets)
            {
                AddResult(resultSet);
            }
        }
        /// <summary>
        /// Each read copies the results into a fresh array; because _results is a lazy chain of
        /// Concat calls, the source sequences are enumerated again on every read.
        /// </summary>
        public Object[] Results { get { return _results.ToArray(); } }

        private IEnumerable<Object> _results = new List<Object>(); 
        /// <summary>
        /// Count tracks result sets, not items: -1 becomes 1 on the first set and then rises by one
        /// per set. For example, three sets of five items give Count 3 and a Results array of 15
        /// items.
        /// </summary>
        private void AddResult(IEnumerable<Object> results)
        {
            _results = _results.Concat(results);
            if (Count == -1)
            {
                Count = 1;
            }
            else
            {
                Count++;
            }
        }
    }

    public class ProcessBulkCommandResultSummary
    {
        public Guid RequestId { get; }
        public DateTime CreatedDate { get; }
        public DateTime CompletedDate { get; }
        public TimeSpan Duration { get; }
        public double DurationSeconds => Duration.TotalSeconds;
        public ProcessBulkCommandActionResult AssetsCreated { get; } 
            = new ProcessBulkCommandFullResult();
        public ProcessBulkCommandActionResult AssetsModified { get; } 
            = new ProcessBulkCommandFullResult();
        public ProcessBulkCommandActionResult AssetsOperatedOn { get; } 
            = new ProcessBulkCommandFullResult();
        public ProcessBulkCommandFailuresResult CommandFailures { get; } 
            = new ProcessBulkCommandFailuresResult();
        public ProcessBulkCommandQueryResult QueryResult { get; } 
            = new ProcessBulkCommandQueryResult();
        public bool Complete { get; }
        /// <summary>
        /// The only constructor sets Complete to true and Processing to false, so every constructed
        /// summary reports itself as finished despite this initializer.
        /// </summary>
        public bool Processing { get; } = true;
        public ProcessBulkCommandResultSummary(DateTime createdDate,
            ProcessBulkCommandActionResult assetsCreated, 
            ProcessBulkCommandActionResult assetsModified = null, 
            ProcessBulkCommandActionResult assetsOperatedOn = null,
            ProcessBulkCommandQueryResult queryResult = null,
            ProcessBulkCommandFailuresResult commandFailures = null)
        {
            RequestId = Guid.NewGuid();

            CreatedDate = createdDate;
            // Duration is measured against DateTime.UtcNow at construction, so createdDate must be
            // a UTC time; a local time would shift the duration by the local offset.
            CompletedDate = DateTime.UtcNow;
            Duration = CompletedDate.Subtract(CreatedDate);

            // Null arguments keep the default result objects from the initializers, whose Count
            // stays -1.
            if (assetsCreated != null)
            {
                AssetsCreated = assetsCreated;
            }
            if (assetsModified != null)
            {
                AssetsModified = assetsModified;
            }
            if (assetsOperatedOn != null)
            {
                AssetsOperatedOn = assetsOperatedOn;
            }
            if (commandFailures != null)
            {
                CommandFailures = commandFailures;
            }
            if (queryResult != null)
            {
                QueryResult = queryResult;
            }

            Complete = true;
            Processing = false;
        }

        /// <summary>
        /// Reflection picks the five result properties, because their declared types derive from
        /// ProcessBulkCommandActionResult, while the dates, flags and Guid are ignored. For
        /// example, with prefix bulk and AssetsCreated.Count 2, context bulk.AssetsCreated is added
        /// with value 2; results with Count 0 or -1 are skipped.
        /// </summary>
        public void TraceProcessBulkCommandResultSummary(ElviRa.EventTracing.TransactionTrace transactionTrace, string prefix)
        {
            foreach (var pi in GetType().GetProperties())
            {
                if (typeof(ProcessBulkCommandActionResult).IsAssignableFrom(pi.PropertyType))
                {
                    var actionResult = (ProcessBulkCommandActionResult)pi.GetValue(this);
                    if (actionResult.Count > 0)
                    {
                        transactionTrace.AddContext(prefix + "." + pi.Name, actionResult.Count);
                    }
                }
            }
        }
    }
}
