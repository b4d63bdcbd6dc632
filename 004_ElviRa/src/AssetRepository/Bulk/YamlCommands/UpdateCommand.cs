/*
 * Handles a YAML update command that can come in one of two shapes. When the node's content is
 * itself an update projection, it is passed once to the HandleNode callback. Otherwise the node's
 * query is run to project per-asset updates, and each resulting key/value pair is wrapped as its
 * own mapping node, unaliased when needed, and passed to HandleNode. In both cases the per-asset
 * work is HandleAssetUpdate, and the list handed over for results is the tracker's updated oid
 * tokens.
 */
using System.Collections;
using System.Collections.Generic;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Meta;
using ElviRa.ServiceHost.Eventing;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk.YamlCommands
{
    public class UpdateCommand : IYamlCommand
    {
        private readonly IMetaModel _metaModel;
        private readonly IServices _services;
        private readonly IProcessYamlQuery _processYamlQuery;

        public UpdateCommand(IMetaModel metaModel, IServices services, IProcessYamlQuery processYamlQuery)
        {
            _processYamlQuery = processYamlQuery;
            _metaModel = metaModel;
            _services = services;
        }

        public void Handle(System.Action<System.Func<YamlMappingNode, CommandResult>, YamlMappingNode, IList, bool> HandleNode, YamlMappingNode node, AliasDict aliasDict, ResultTracking resultTracking)
        {
            var contentNode = node.GetAliasedNodeContent();

            if (contentNode.IsUpdateProjection())
            {
                HandleNode(HandleAssetUpdate, contentNode, resultTracking.UpdatedOidTokens, false);
                return;
            }

            var assetProjections = ProjectAssetUpdates(contentNode, aliasDict);
            foreach (var keyValuePair in assetProjections)
            {
                // Each pair is wrapped in a one-entry mapping node, so HandleNode receives the
                // same node type as in the direct projection case.
                var yamlMappingNodeKeyValueWrapper = new YamlMappingNode(keyValuePair);
                var aliasedNodeContent = yamlMappingNodeKeyValueWrapper.IsAliased()
                                              ? yamlMappingNodeKeyValueWrapper.GetAliasedNodeContent()
                                              : yamlMappingNodeKeyValueWrapper;
                HandleNode(HandleAssetUpdate, aliasedNodeContent, resultTracking.UpdatedOidTokens, true);
            }
        }

        private CommandResult HandleAssetUpdate(YamlMappingNode node)
        {
            return ProcessAssetUpdateCommands.Update(_metaModel, _services, node);
        }

        /// <summary>
        /// Builds the query text from the node, using aliasDict, and takes the update mapping
        /// stored under the asset update key. ProjectAssetUpdateCommands then turns both into one
        /// mapping of per-asset updates.
        /// </summary>
        private YamlMappingNode ProjectAssetUpdates(YamlMappingNode node, AliasDict aliasDict)
        {
            var queryString = node.GetQueryBody(aliasDict);
            var updateProjections = node.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.AssetUpdateKey);

            var validatedMappings = ProjectAssetUpdateCommands.Project(queryString, _processYamlQuery, _services, _metaModel, updateProjections);
            return validatedMappings;
        }
    }
}
