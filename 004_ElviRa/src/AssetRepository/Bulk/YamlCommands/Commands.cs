/*
 * Each class turns one kind of bulk YAML command into calls of the handleNode callback. Each call
 * passes a function that runs the command on a mapping node, the node itself, the ResultTracking
 * list that collects the outcome, and a flag that is true when a query found the asset. Create
 * commands are split into one node per entry. Query, operation and aliased commands first unwrap
 * an "@alias" wrapper. Aliases recorded in AliasDict are swapped for Oid tokens before a query
 * runs or an update picks its asset. ConfigCommand runs nothing and only sets IncludeOidTokens
 * from its node.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Meta;
using Newtonsoft.Json.Linq;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk.YamlCommands
{
    /// <summary>
    /// One kind of bulk command. Handle passes each asset-level command to handleNode with the
    /// function that runs it, the list its result goes to, and whether a query found it.
    /// </summary>
    public interface IYamlCommand
    {
        void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking);
    }

    public interface IConfigCommand
    {
        bool IncludeOidTokens { get; }
    }

    public interface IYamlCommandFactory
    {
        IYamlCommand GetYamlCommand(YamlMappingNode aliasedNode);
    }

    /// <summary>
    /// Creates the assets of a projected create command, parents before the children that refer
    /// to them by alias.
    /// </summary>
    public class CreateCommand : IYamlCommand
    {
        private readonly IAssetRepository _assetRepository;
        private readonly IProcessYamlQuery _processYamlQuery;

        public CreateCommand(IAssetRepository assetRepository, IProcessYamlQuery processYamlQuery)
        {
            _assetRepository = assetRepository;
            _processYamlQuery = processYamlQuery;
        }

        public void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            foreach (var asset in node.Children)
            {
                // Each entry is wrapped in its own single-entry mapping that keeps its key, so
                // every asset gets its own handleNode call and result; a command with entries "@a"
                // and "@b" makes two calls.
                var aliased = new YamlMappingNode(new[] { asset });
                // The single node goes to the create processor as a one-document stream, together
                // with the same aliasDict for every entry.
                handleNode(command => ProcessAssetCreateCommands.Process(_assetRepository, new YamlStream(new YamlDocument(command)), aliasDict, _processYamlQuery),
                    aliased, resultTracking.CreatedOidTokens, false);
            }
        }
    }

    /// <summary>
    /// Runs a query; its result is one object per asset found.
    /// </summary>
    public class QueryCommand : IYamlCommand
    {
        private readonly IProcessYamlQuery _processYamlQuery;

        public QueryCommand(IProcessYamlQuery processYamlQuery)
        {
            _processYamlQuery = processYamlQuery;
        }

        public void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            handleNode(query =>
            {
                try
                {
                    // RetrieveRaw gives an array per query document and an object per asset, and
                    // SelectMany flattens them: two documents finding 2 and 3 assets give one list
                    // of 5 objects.
                    var documents = JArray.Parse(_processYamlQuery.RetrieveRaw(query.GetQueryBody(aliasDict)));
                    return CommandResult.Succeeded(documents.SelectMany(document => document).Cast<object>().ToList());
                }
                catch (Exception ex)
                {
                    // A failing query comes back as a failed result instead of an exception, so
                    // handleNode gets a result either way.
                    return CommandResult.Failed(ex);
                }
            }, node.GetAliasedNodeContent(), resultTracking.QueryResults, false);
        }
    }

    /// <summary>
    /// Executes an operation on one asset, or on every asset its query finds.
    /// </summary>
    public class OperationCommand : IYamlCommand
    {
        private readonly IMetaModel _metaModel;
        private readonly IServices _services;
        private readonly IProcessYamlQuery _processYamlQuery;

        public OperationCommand(IMetaModel metaModel, IServices services, IProcessYamlQuery processYamlQuery)
        {
            _metaModel = metaModel;
            _services = services;
            _processYamlQuery = processYamlQuery;
        }

        public void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            var content = node.GetAliasedNodeContent();
            // A command that names an asset Oid runs on that one asset directly, without a query.
            if (content.MapContainsKey(AssetRepositoryConstants.AssetOidKey))
            {
                handleNode(Operate, content, resultTracking.OperatedOidTokens, false);
                return;
            }
            var execute = content.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.AssetExecuteKey);
            // The query body leaves out the update and execute parts, and the projection repeats
            // the op and args for each asset the query finds.
            var projected = ProjectAssetOperationCommands.Project(content.GetQueryBody(aliasDict), _processYamlQuery,
                execute.GetChildNodeString(AssetRepositoryConstants.OpKey), execute.GetChildNode<YamlNode>(AssetRepositoryConstants.ArgsKey));
            // Every projected entry's value is one operation mapping, flagged true because a query
            // found its asset.
            foreach (var operation in projected.Children)
                handleNode(Operate, (YamlMappingNode)operation.Value, resultTracking.OperatedOidTokens, true);
        }

        private CommandResult Operate(YamlMappingNode node) => ProcessAssetOperationCommands.Operate(_metaModel, _services, node);
    }

    /// <summary>
    /// "config: counts-only: true" leaves the Oid tokens out of the results.
    /// </summary>
    public partial class ConfigCommand
    {
        public void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            var config = node.GetAliasedNodeContent().GetChildNode<YamlMappingNode>(AssetRepositoryConstants.ConfigKey);
            // When "config" is missing or is not a mapping, config is null, countsOnly stays null
            // and IncludeOidTokens keeps its value.
            var countsOnly = config?.GetChildNodeString(AssetRepositoryConstants.CountsOnly);
            // bool.Parse accepts only "true" or "false", in any case, and throws on other text;
            // "counts-only: true" sets IncludeOidTokens to false.
            if (countsOnly != null)
                IncludeOidTokens = !bool.Parse(countsOnly);
        }
    }

    /// <summary>
    /// An update of the asset an earlier command created under an alias: "&lt;&lt;&lt;: @alias".
    /// </summary>
    public partial class AliasedCommand
    {
        public const string AliasKey = "<<<";

        private readonly IMetaModel _metaModel;
        private readonly IServices _services;

        public AliasedCommand(IMetaModel metaModel, IServices services)
        {
            _metaModel = metaModel;
            _services = services;
        }

        public void Handle(Action<Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> handleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            var content = node.GetAliasedNodeContent();
            // The alias text is read from the "<<<" entry of the unwrapped content.
            var alias = content.GetChildNodeString(AliasKey);
            // A known alias is replaced by the Oid token of the asset it stands for, and an
            // unknown one is passed on as written. The update part is copied unchanged beside it.
            var update = new YamlMappingNode
            {
                { AssetRepositoryConstants.AssetOidKey, aliasDict.TryGetValue(alias ?? "", out var token) ? token : alias },
                { AssetRepositoryConstants.AssetUpdateKey, content.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.AssetUpdateKey) }
            };
            // The rebuilt node has the form of an update projection, an Oid plus an update, so the
            // update processor needs no query to find its asset.
            handleNode(command => ProcessAssetUpdateCommands.Update(_metaModel, _services, command), update, resultTracking.UpdatedOidTokens, false);
        }
    }
}
