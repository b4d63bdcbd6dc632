/*
 * Flattens a nested YAML asset definition into a single mapping from alias to attribute mapping,
 * so nested child assets become separate top-level entries. Project records the current asset in a
 * shared list and recurses into each mapping found inside its sequences, passing the current alias
 * as the context. It then strips those child mappings from the parent's attributes. Assets without
 * an alias get a generated one, and each child's context entry holds its parent's alias, which
 * keeps the parent link after flattening.
 */
namespace ElviRa.AssetRepository.Bulk
{
    using System.Collections.Generic;
    using System.Linq;
    using ElviRa.AssetRepository.Helpers;
    using Meta;
    using YamlDotNet.RepresentationModel;
    using System;

    internal static class ProjectAssetCreateCommands
    {
        public static YamlMappingNode Project(YamlMappingNode attributes, IMetaModel metaModel, IServices services,
            string contextAliasOrOidToken = null, IList<AssetAlias> assets = null)
        {
            assets = assets ?? new List<AssetAlias>();
            var assetAlias = GetAssetAlias(attributes);
            if (contextAliasOrOidToken != null) {
                // This writes into the caller's mapping node, so the input YAML is changed in
                // place.
                assetAlias.Attributes.Children[AssetRepositoryConstants.ContextOid] = contextAliasOrOidToken;
            }
            assets.Add(assetAlias);
            // The position is captured before recursion because children are appended after the
            // parent; UpdateAssetAlias then replaces the parent's entry by that index.
            var position = assets.Count - 1;
            ProcessChildren(assetAlias, metaModel, services, assets);
            UpdateAssetAlias(position, assetAlias, assets);
            // Recursive calls also build this mapping, but only the result of the outermost call
            // reaches the caller.
            return GetAssetAttributes(assets);
        }

        private static AssetAlias GetAssetAlias(YamlMappingNode attributesRoot)
        {
            string alias;
            var attributesMapping = attributesRoot;

            if (attributesRoot.IsAliased())
            {
                // An aliased node has the form alias: mapping, so the alias is its first key and
                // the attributes are its first value.
                alias = attributesRoot.Children.First().Key.ToString();
                attributesMapping = attributesRoot.Children.First().Value as YamlMappingNode;
                if (attributesMapping == null) throw new NullReferenceException("The supplied value was not a valid YamlMappingNode");
            }
            else
            {
                // A new Guid per call keeps generated aliases distinct between assets.
                alias = AssetRepositoryConstants.AliasPrefix + Guid.NewGuid() + AssetRepositoryConstants.AutoAliasSuffix;
            }

            var assetType = attributesMapping.Children[AssetRepositoryConstants.AssetTypeKey].ToString();

            return new AssetAlias {
                Alias = alias,
                Attributes = attributesMapping
            };
        }

        private static void ProcessChildren(AssetAlias parentAssetAlias, IMetaModel metaModel, IServices services,
            IList<AssetAlias> assets)
        {
            var sequenceNodesContainingMappingNodes =
                YamlHelper.GetSequenceNodesContainingMappingNodes(parentAssetAlias.Attributes);

            foreach (var sequenceNodesContainingMappingNode in sequenceNodesContainingMappingNodes)
            {
                foreach (dynamic attributes in sequenceNodesContainingMappingNode.Value)
                {
                    Project(attributes, metaModel, services, parentAssetAlias.Alias, assets);
                }
            }
        }

        private static void UpdateAssetAlias(int position, AssetAlias assetAlias, IList<AssetAlias> assets)
        {
            // The predicate rejects any mapping that contains the asset type key, so nested asset
            // definitions, already projected as separate entries, are not repeated inside the
            // parent.
            var newAttributes = YamlHelper.
                GetScalarsAndSequencesOfScalarsAndMappingNodesPassingFilter(assetAlias.Attributes, 
                    map => !map.MapContainsKey(AssetRepositoryConstants.AssetTypeKey));
            assetAlias.Attributes = newAttributes;
            assets[position] = assetAlias;
        }

        private static YamlMappingNode GetAssetAttributes(IEnumerable<AssetAlias> assets)
        {
            // ToDictionary throws if two assets share an alias, for example when the same explicit
            // alias is used on two nested assets.
            var dict = assets.ToDictionary(alias => alias.Alias);
            var attributesMap = new YamlMappingNode();

            foreach (var assetAliasPair in dict)
            {
                attributesMap.Children[assetAliasPair.Key] = assetAliasPair.Value.Attributes;
            }

            return attributesMap;
        }
    }
}
