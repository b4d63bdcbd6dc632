/*
 * Expands one operation request over every asset a query returns, producing a mapping of per-asset
 * operation commands. Each command holds the asset's momentless OID token and an execute map with
 * the operation name and arguments. These use the same keys that
 * ProcessAssetOperationCommands.Operate reads. Arguments are resolved once, before the loop, and
 * the same resolved node is placed in every command.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.AssetRepository.Helpers;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk
{
    internal static class ProjectAssetOperationCommands
    {
        public static YamlMappingNode Project(string query, IProcessYamlQuery processYamlQuery, string executeOperation, YamlNode argsNode)
        {
            var result = new YamlMappingNode();
            var queryResult = processYamlQuery.Retrieve(query);
            var resolvedArgs = ResolveArgs(processYamlQuery, argsNode);

            foreach (var asset in queryResult)
            {
                var operationCommand = new YamlMappingNode {
                    {
                        AssetRepositoryConstants.OpKey,
                        executeOperation
                    }, 
                    {
                        AssetRepositoryConstants.ArgsKey,
                        resolvedArgs
                    }
                };

                var assetOperation = new YamlMappingNode {
                    {
                        new YamlScalarNode(AssetRepositoryConstants.AssetOidKey), 
                        new YamlScalarNode((asset as Asset).Oid.Momentless.Token)
                    },
                    {
                        new YamlScalarNode(AssetRepositoryConstants.AssetExecuteKey),
                        operationCommand
                    }
                };

                // Each command is keyed by the alias prefix plus a fresh GUID, so keys stay unique
                // however many assets match.
                var aliasedKey = AssetRepositoryConstants.AliasPrefix + Guid.NewGuid().ToString();

                result.Add(new YamlScalarNode(aliasedKey), assetOperation);
            }
            return result;
        }

        /// <summary>
        /// Builds a new args map. Map-valued arguments are treated as sub-select queries and
        /// replaced by the first OID they return, while other values are copied as they are.
        /// Anything that is not a mapping, including null, yields an empty map.
        /// </summary>
        private static YamlNode ResolveArgs(IProcessYamlQuery processYamlQuery, YamlNode args)
        {
            var resolvedArgsNode = new YamlMappingNode();
            
            if (args as YamlMappingNode != null)
            {
                var argsMap = args as YamlMappingNode;

                foreach (var arg in argsMap.Children)
                {
                    YamlNode value;
                    if (arg.Value as YamlMappingNode != null)
                    {
                        IEnumerable<string> oids = SubSelectQueryHelper.SelectOids(processYamlQuery, arg.Value);
                        value = new YamlScalarNode(oids.First());
                    }
                    else
                    {
                        value = arg.Value;
                    }
                    resolvedArgsNode.Add(arg.Key, value);
                }
            }

            return resolvedArgsNode;
        }
    }
}
