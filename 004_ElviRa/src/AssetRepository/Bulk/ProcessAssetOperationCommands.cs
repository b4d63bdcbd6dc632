/*
 * Runs one named operation on one asset described by a YAML command node, and reports the outcome
 * as a CommandResult. Operate reads the asset's OID token, the operation name and an optional
 * argument map, then looks up the asset with deleted assets included. ExecuteOperation then finds
 * the operation through the meta model by asset type and name and runs it. Any exception from
 * parsing, lookup or execution becomes a failed result instead of propagating.
 */
using System;
using System.Collections;
using System.Linq;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Meta;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk
{
    internal static class ProcessAssetOperationCommands
    {
        public static CommandResult Operate(
            IMetaModel metaModel,
            IServices services,
            YamlMappingNode updateCommand)
        {
            try
            {
                var assetOid = updateCommand.GetChildNodeString(AssetRepositoryConstants.AssetOidKey);
                YamlMappingNode assetExecuteOp = updateCommand.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.AssetExecuteKey);

                var operationName = assetExecuteOp.GetChildNodeString(AssetRepositoryConstants.OpKey);
                YamlMappingNode argsNode = assetExecuteOp.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.ArgsKey);
                IDictionary args = GetArgs(argsNode);

                Query2 query = new Query2(Oid.FromToken(assetOid, metaModel));
                // Deleted assets are included in the lookup, so an operation can still target an
                // asset that has been deleted.
                query.ConsiderDeleted = true;
                var queryResult = services.Retrieve(query);

                // An OID that matches nothing yields a not-found result here instead of reaching
                // GetOnlyAsset.
                if (queryResult.TotalAvailable == 0)
                {
                    return CommandResult.AssetNotFound();
                }

                Asset asset = queryResult.GetOnlyAsset();

                ExecuteOperation(asset, operationName, metaModel, services, args);

                // The success result carries the asset's token without its moment part.
                return CommandResult.Succeeded(asset.Oid.Momentless.Token);
            }
            catch (Exception e)
            {
                return CommandResult.Failed(e);
            }
        }

        private static IDictionary GetArgs(YamlMappingNode argsNode)
        {
            if (argsNode == null)
            {
                // A missing args node gives the operation null args, not an empty dictionary.
                return null;
            }

            // Keys become their string form, while values stay as YAML nodes boxed as object, so
            // the operation receives raw nodes rather than parsed values.
            return argsNode.Children.ToDictionary(c => c.Key.ToString(), c => c.Value as object);
        }

        private static void ExecuteOperation(IAsset asset, string operationName, IMetaModel metaModel, IServices services, IDictionary args)
        {
            // The operation key joins the asset type token and the operation name with a dot, so
            // type token X and name Y give X.Y.
            IOperation operation = metaModel.GetOperation(asset.AssetType.Token + "." + operationName);
            operation.Execute(asset.Oid, services, args, "Executed through api/Assets");
        }
    }
}
