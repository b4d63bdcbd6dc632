/*
 * Turns one bulk update over a query into per-asset update commands plus any nested create
 * commands. It first builds a single update template from the attribute map. Find/replace maps and
 * empty arrays are copied unchanged, type-specific maps keep their first resulting node, and every
 * other form is normalised into a map with add and remove lists. Then, for each asset the query
 * returns, it adds a command that pairs the asset's momentless OID token with that template under
 * a unique alias key. It also merges in the create commands built from add entries that carry an
 * asset type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Localization;
using ElviRa.Meta;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk
{
    internal static class ProjectAssetUpdateCommands
    {
        public static YamlMappingNode Project(
            string query,
            IProcessYamlQuery processYamlQuery,
            IServices services,
            IMetaModel metaModel,
            YamlMappingNode updateAttributes)
        {
            var aliasedUpdateTemplate = new YamlMappingNode();
            foreach (var attributeUpdate in updateAttributes.Children)
            {
                var nestedCommand = new YamlMappingNode();
                var value = attributeUpdate.Value;
                var valuesToAdd = new List<string>();
                var valuesToRemove = new List<string>();
                var typeSpecificUpdates = new List<YamlMappingNode>();

                if (value.IsFindAndReplace())
                {
                    // The find/replace map is kept as written, so the per-asset update performs
                    // the find and replace itself.
                    YamlHelper.CopyNodeIntoObject(value, attributeUpdate.Key, aliasedUpdateTemplate);
                }
                else if (YamlHelper.IsEmptyArray(value))
                {
                    YamlHelper.CopyNodeIntoObject(value, attributeUpdate.Key, aliasedUpdateTemplate);
                }
                else
                {
                    if (value.IsAddOrRemoveObject())
                    {
                        value.ProcessAddOrRemoveObject(valuesToAdd, valuesToRemove, processYamlQuery);
                    }
                    else if (value.IsObject())
                    {
                        value.ProcessObjectNodes(typeSpecificUpdates, valuesToRemove, valuesToAdd, metaModel, services);
                    }
                    else if (value.IsArray())
                    {
                        YamlHelper.ProcessArrayNodeScalars(valuesToAdd, attributeUpdate);
                    }
                    else if (value.IsScalar())
                    {
                        valuesToAdd.Add(value.ToString());
                    }

                    // When object processing produced type-specific nodes, only the first becomes
                    // the attribute's entry, and any add or remove values collected alongside are
                    // not written.
                    if (typeSpecificUpdates.Count > 0)
                    {
                        aliasedUpdateTemplate.Children[attributeUpdate.Key] = typeSpecificUpdates[0];
                    }
                    else
                    {
                        // Both keys are always written, possibly with empty lists; a scalar x
                        // gives add [x] and remove []. This is the add/remove form that the
                        // per-asset update recognises.
                        nestedCommand.Children[AssetRepositoryConstants.AddKey] =
                            new YamlSequenceNode(valuesToAdd.Select(v => new YamlScalarNode(v)));
                        nestedCommand.Children[AssetRepositoryConstants.RemoveKey] =
                            new YamlSequenceNode(valuesToRemove.Select(v => new YamlScalarNode(v)));
                        aliasedUpdateTemplate.Children[attributeUpdate.Key] = nestedCommand;
                    }
                }
            }

            // Add entries whose map contains an asset type key describe new assets to create for
            // each matched asset, not values to add.
            var addCommands = updateAttributes
                .GetMappingNodesPassingFilter(AssetRepositoryConstants.AddKey, map => map.MapContainsKey(AssetRepositoryConstants.AssetTypeKey))
                .ToList();

            var result = new YamlMappingNode();

            var queryResult = processYamlQuery.Retrieve(query);

            foreach (var asset in queryResult)
            {
                // Every asset's command points to the same template node, so the template is built
                // once and not copied per asset.
                var commandsForAsset = new YamlMappingNode { { AssetRepositoryConstants.AssetOidKey, (asset as Asset).Oid.Momentless.Token }, { AssetRepositoryConstants.AssetUpdateKey, aliasedUpdateTemplate } };

                var aliasedKey = AssetRepositoryConstants.AliasPrefix + Guid.NewGuid().ToString();

                result.Add(aliasedKey, commandsForAsset);

                foreach (var addCommand in addCommands)
                {
                    // The create projection receives the asset's full token, not the momentless
                    // one.
                    YamlMappingNode addCommandWithAsset = ProjectAssetCreateCommands.Project(addCommand, metaModel, services, (asset as Asset).Oid.Token);

                    foreach (var child in addCommandWithAsset.Children)
                    {
                        // Create commands are merged by key, and a key already present is
                        // overwritten.
                        result.Children[child.Key] = child.Value;
                    }
                }
            }
            return result;
        }
    }
}
