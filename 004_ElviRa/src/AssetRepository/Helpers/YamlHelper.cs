using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElviRa.AssetRepository.YamlCommands;
using ElviRa.Meta;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using YamlDotNet.RepresentationModel;
using YamlDotNet.Serialization;

namespace ElviRa.AssetRepository.Helpers
{
    public static class YamlHelper
    {
        /// <summary>
        /// Reads YAML given as text, a stream or a reader; a YamlStream is taken as it is.
        /// </summary>
        public static YamlStream GetYamlStream(object yaml)
        {
            if (yaml is YamlStream loaded)
                return loaded;
            TextReader reader = yaml is string text ? new StringReader(text)
                : yaml is Stream stream ? new StreamReader(stream)
                : yaml as TextReader ?? throw new ArgumentTypeException(yaml);
            var result = new YamlStream();
            result.Load(reader);
            return result;
        }

        public static string ConvertListOfYamlMappingNodesToYamlString(IEnumerable<ProjectedCommand> projectedCommands)
        {
            var stream = new YamlStream(projectedCommands.Select(command => new YamlDocument(command.Projection)));
            using (var writer = new StringWriter())
            {
                stream.Save(writer, false);
                return writer.ToString();
            }
        }

        /// <summary>
        /// A JSON array with one element per YAML document; scalars stay text.
        /// </summary>
        public static string ConvertYamlStringToJsonString(string yaml)
        {
            var documents = new JArray(GetYamlStream(yaml).Documents.Select(document => ToJson(document.RootNode)));
            return documents.ToString(Formatting.None);
        }

        internal static JToken ToJson(YamlNode node)
        {
            switch (node)
            {
                case YamlMappingNode mapping:
                    var json = new JObject();
                    foreach (var child in mapping.Children)
                        json[child.Key.ToString()] = ToJson(child.Value);
                    return json;
                case YamlSequenceNode sequence:
                    return new JArray(sequence.Children.Select(ToJson));
                default:
                    var value = ((YamlScalarNode)node).Value;
                    return value == null ? JValue.CreateNull() : new JValue(value);
            }
        }

        /// <summary>
        /// The entries whose value is a scalar, a list of scalars or a mapping the filter passes.
        /// </summary>
        public static YamlMappingNode GetScalarsAndSequencesOfScalarsAndMappingNodesPassingFilter(YamlMappingNode node, Func<YamlMappingNode, bool> filter)
        {
            var result = new YamlMappingNode();
            foreach (var child in node.Children)
            {
                bool keep = child.Value is YamlScalarNode
                    || (child.Value is YamlSequenceNode sequence && sequence.Children.All(item => item is YamlScalarNode))
                    || (child.Value is YamlMappingNode mapping && filter(mapping));
                if (keep)
                    result.Add(child.Key, child.Value);
            }
            return result;
        }

        /// <summary>
        /// The entries whose value is a non-empty list of mappings: nested assets.
        /// </summary>
        public static IEnumerable<KeyValuePair<YamlNode, YamlSequenceNode>> GetSequenceNodesContainingMappingNodes(YamlMappingNode node)
        {
            return node.Children.Where(child => child.Value is YamlSequenceNode sequence
                    && sequence.Children.Count > 0 && sequence.Children.All(item => item is YamlMappingNode))
                .Select(child => new KeyValuePair<YamlNode, YamlSequenceNode>(child.Key, (YamlSequenceNode)child.Value)).ToList();
        }

        public static void CopyNodeIntoObject(YamlNode value, YamlNode key, YamlMappingNode target)
        {
            target.Children[key] = value;
        }

        public static bool IsEmptyArray(YamlNode node)
        {
            return node is YamlSequenceNode sequence && sequence.Children.Count == 0;
        }

        public static void ProcessArrayNodeScalars(List<string> values, KeyValuePair<YamlNode, YamlNode> attribute)
        {
            values.AddRange(((YamlSequenceNode)attribute.Value).Children.OfType<YamlScalarNode>().Select(scalar => scalar.Value));
        }

        internal static string ToYamlString(YamlNode node)
        {
            using (var writer = new StringWriter())
            {
                new SerializerBuilder().Build().Serialize(writer, node);
                return writer.ToString();
            }
        }
    }

    /// <summary>
    /// Reading bulk commands: a document is a mapping; an aliased one holds a single entry whose key
    /// is the alias ("@name") and whose value is the command.
    /// </summary>
    public static class YamlNodeExtensions
    {
        public static bool IsAliased(this YamlMappingNode node)
        {
            return node.Children.Count == 1 && node.Children.First().Key is YamlScalarNode key
                && key.Value.StartsWith(AssetRepositoryConstants.AliasPrefix, StringComparison.Ordinal)
                && node.Children.First().Value is YamlMappingNode;
        }

        public static string GetAlias(this YamlMappingNode node) => node.Children.First().Key.ToString();

        public static YamlMappingNode GetAliasedNodeContent(this YamlMappingNode node)
        {
            return node.IsAliased() ? (YamlMappingNode)node.Children.First().Value : node;
        }

        /// <summary>
        /// Null when the key is missing or holds another kind of node.
        /// </summary>
        public static T GetChildNode<T>(this YamlMappingNode node, string key) where T : YamlNode
        {
            return node.Children.TryGetValue(new YamlScalarNode(key), out var child) ? child as T : null;
        }

        public static string GetChildNodeString(this YamlMappingNode node, string key)
        {
            return node.GetChildNode<YamlScalarNode>(key)?.Value;
        }

        public static bool MapContainsKey(this YamlMappingNode node, string key)
        {
            return node.Children.ContainsKey(new YamlScalarNode(key));
        }

        public static YamlMappingNode FilterMappingNode(this YamlMappingNode node, string key)
        {
            return new YamlMappingNode(node.Children.Where(child => child.Key.ToString() != key));
        }

        /// <summary>
        /// Under each attribute, the mappings listed at the key (such as "add") that pass the filter.
        /// </summary>
        public static IEnumerable<YamlMappingNode> GetMappingNodesPassingFilter(this YamlMappingNode node, string key, Func<YamlMappingNode, bool> filter)
        {
            foreach (var attribute in node.Children.Select(child => child.Value).OfType<YamlMappingNode>())
            {
                var listed = attribute.Children.TryGetValue(new YamlScalarNode(key), out var value) ? value : null;
                var items = listed is YamlSequenceNode sequence ? sequence.Children : new List<YamlNode> { listed };
                foreach (var item in items.OfType<YamlMappingNode>().Where(filter))
                    yield return item;
            }
        }

        /// <summary>
        /// The command without its update or execute part, as YAML, with known aliases replaced by
        /// the Oid tokens they stand for.
        /// </summary>
        public static string GetQueryBody(this YamlMappingNode node, AliasDict aliasDict)
        {
            var query = new YamlMappingNode(node.GetAliasedNodeContent().Children
                .Where(child => child.Key.ToString() != AssetRepositoryConstants.AssetUpdateKey && child.Key.ToString() != AssetRepositoryConstants.AssetExecuteKey));
            return YamlHelper.ToYamlString(ReplaceAliases(query, aliasDict));
        }

        /// <summary>
        /// A copy with every value that is a known alias replaced by its Oid token; keys stay.
        /// </summary>
        internal static YamlMappingNode ApplyAliases(this YamlMappingNode node, AliasDict aliasDict)
        {
            return (YamlMappingNode)ReplaceAliases(node, aliasDict);
        }

        private static YamlNode ReplaceAliases(YamlNode node, AliasDict aliasDict)
        {
            switch (node)
            {
                case YamlMappingNode mapping:
                    return new YamlMappingNode(mapping.Children.Select(child => new KeyValuePair<YamlNode, YamlNode>(child.Key, ReplaceAliases(child.Value, aliasDict))));
                case YamlSequenceNode sequence:
                    return new YamlSequenceNode(sequence.Children.Select(child => ReplaceAliases(child, aliasDict)));
                default:
                    var value = ((YamlScalarNode)node).Value;
                    return value != null && aliasDict.TryGetValue(value, out var token) ? new YamlScalarNode(token) : node;
            }
        }

        public static JObject JObjectFromMappingNode(this YamlMappingNode node) => (JObject)YamlHelper.ToJson(node);

        public static IEnumerable<string> GetScalarValuesFromNode(this YamlNode node) => node.GetScalarValuesFromNode(null);

        /// <summary>
        /// A scalar, the scalars of a list, or the Oid tokens a sub-select query (a mapping, alone
        /// or in a list) finds.
        /// </summary>
        public static IEnumerable<string> GetScalarValuesFromNode(this YamlNode node, IProcessYamlQuery processYamlQuery)
        {
            switch (node)
            {
                case YamlScalarNode scalar:
                    return new[] { scalar.Value };
                case YamlSequenceNode sequence:
                    return sequence.Children.SelectMany(child => child.GetScalarValuesFromNode(processYamlQuery)).ToList();
                default:
                    if (processYamlQuery == null)
                        throw new InvalidOperationException("A sub-select query needs a query processor");
                    return SubSelectQueryHelper.SelectOids(processYamlQuery, node);
            }
        }

        public static bool IsScalar(this YamlNode node) => node is YamlScalarNode;

        public static bool IsArray(this YamlNode node) => node is YamlSequenceNode;

        public static bool IsObject(this YamlNode node) => node is YamlMappingNode;

        public static bool IsMapContainingKeys(this YamlNode node, string[] keys)
        {
            return node is YamlMappingNode mapping && keys.All(mapping.MapContainsKey);
        }

        public static bool IsMapContainingAnyMatchingKey(this YamlNode node, string[] keys)
        {
            return node is YamlMappingNode mapping && keys.Any(mapping.MapContainsKey);
        }

        public static bool IsFindAndReplace(this YamlNode node) =>
            node.IsMapContainingKeys(new[] { AssetRepositoryConstants.FindKey, AssetRepositoryConstants.ReplaceKey });

        public static bool IsAddOrRemoveObject(this YamlNode node) =>
            node.IsMapContainingAnyMatchingKey(new[] { AssetRepositoryConstants.AddKey, AssetRepositoryConstants.RemoveKey });

        /// <summary>
        /// Collects the values listed under "add" and "remove"; a listed query adds what it finds.
        /// Mappings that name an asset type are new assets, created by their own commands.
        /// </summary>
        public static void ProcessAddOrRemoveObject(this YamlNode node, List<string> valuesToAdd, List<string> valuesToRemove, IProcessYamlQuery processYamlQuery)
        {
            foreach (var child in ((YamlMappingNode)node).Children)
            {
                var target = child.Key.ToString() == AssetRepositoryConstants.AddKey ? valuesToAdd
                    : child.Key.ToString() == AssetRepositoryConstants.RemoveKey ? valuesToRemove : null;
                if (target == null)
                    continue;
                var values = child.Value is YamlSequenceNode sequence
                    ? new YamlSequenceNode(sequence.Children.Where(item => !(item is YamlMappingNode mapping && mapping.MapContainsKey(AssetRepositoryConstants.AssetTypeKey))))
                    : child.Value;
                if (values is YamlMappingNode single && single.MapContainsKey(AssetRepositoryConstants.AssetTypeKey))
                    continue;
                target.AddRange(values.GetScalarValuesFromNode(processYamlQuery));
            }
        }

        /// <summary>
        /// An object value is either a query, whose finds become the values, or an update for the
        /// attribute's type (such as a rank's "before").
        /// </summary>
        public static void ProcessObjectNodes(this YamlNode node, List<YamlMappingNode> typeSpecificUpdates, List<string> valuesToRemove,
            List<string> valuesToAdd, IMetaModel metaModel, IServices services)
        {
            var mapping = (YamlMappingNode)node;
            if (mapping.IsQuery())
                valuesToAdd.AddRange(mapping.GetScalarValuesFromNode(new YamlQueryProcessor(metaModel, services)));
            else
                typeSpecificUpdates.Add(mapping);
        }

        public static bool IsConfig(this YamlMappingNode node) => node.MapContainsKey(AssetRepositoryConstants.ConfigKey);

        public static bool IsUpdateCommand(this YamlMappingNode node) => node.MapContainsKey(AssetRepositoryConstants.AssetUpdateKey);

        public static bool IsOperationCommand(this YamlMappingNode node) => node.MapContainsKey(AssetRepositoryConstants.AssetExecuteKey);

        public static bool IsQuery(this YamlMappingNode node) => node.MapContainsKey(AssetRepositoryConstants.AssetQueryKey);

        public static bool IsCreateCommand(this YamlMappingNode node) => node.MapContainsKey(AssetRepositoryConstants.AssetTypeKey);

        /// <summary>
        /// An update already aimed at one asset: its Oid and the update, with no query.
        /// </summary>
        public static bool IsUpdateProjection(this YamlMappingNode node) =>
            node.MapContainsKey(AssetRepositoryConstants.AssetOidKey) && node.IsUpdateCommand() && !node.IsQuery();
    }
}
