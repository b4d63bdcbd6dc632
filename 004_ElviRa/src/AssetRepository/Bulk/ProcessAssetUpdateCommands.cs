/*
 * Applies a set of attribute updates, read from a YAML command, to one asset found by its OID
 * token. Each attribute's value node picks a path: a find/replace map, an empty array that clears
 * the attribute, an add/remove map, another map for a type-specific updater, or plain scalars to
 * add. Find/replace and clearing load and save their own copy of the asset at once, and the
 * type-specific path goes through an updater. The remaining add and remove values are applied to
 * the main asset, which is saved once after all attributes. Read-only relations are changed from
 * the other side, by setting the reciprocal relation on each related asset and saving it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.AssetRepository.Bulk.Updaters;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Meta;
using YamlDotNet.RepresentationModel;
using ace = ElviRa.AssetRepository.Helpers;

namespace ElviRa.AssetRepository.Bulk
{
    internal static class ProcessAssetUpdateCommands
    {
        /// <summary>
        /// Returns a success result with the momentless token, or a failed result wrapping any
        /// exception thrown while reading the command, loading the asset, updating or saving.
        /// </summary>
        public static ace.CommandResult Update(
            IMetaModel metaModel,
            IServices services,
            YamlMappingNode updateCommand)
        {
            try
            {
                var assetOid = updateCommand.GetChildNodeString(AssetRepositoryConstants.AssetOidKey);
                YamlMappingNode updateAttributes = updateCommand.GetChildNode<YamlMappingNode>(AssetRepositoryConstants.AssetUpdateKey);

                Asset asset = GetAssetByOid(assetOid, services, metaModel);
                UpdateAssetAttributes(asset, updateAttributes, services, metaModel);

                return CommandResult.Succeeded(asset.Oid.Momentless.Token);
            }
            catch (Exception e)
            {
                return CommandResult.Failed(e);
            }
        }


        private static void UpdateAssetAttributes(Asset asset, YamlMappingNode updateAttributes, IServices services, IMetaModel metaModel)
        {
            foreach (var attributeUpdate in updateAttributes.Children)
            {
                IAttributeDefinition attribDef = asset.AssetType.GetAttributeDefinition(attributeUpdate.Key.ToString());
                YamlNode valueNode = attributeUpdate.Value;

                // Fresh lists are made for each attribute, so values never carry over from one
                // attribute to the next; only the add/remove and plain-scalar paths fill them.
                var valuesToRemove = new List<string>();
                var valuesToAdd = new List<string>();

                // This test runs before the general map tests because a find/replace map is also a
                // mapping and would otherwise reach the type-specific path.
                if (IsFindAndReplace(valueNode))
                {
                    ProcessFindAndReplace(valueNode, asset.Oid, attribDef, services);
                    continue;
                }

                // Clearing works on a separately loaded copy of the asset and saves it at once;
                // the main asset is not changed for this attribute.
                if (YamlHelper.IsEmptyArray(valueNode))
                {
                    ClearMultiValueRelation(asset.Oid, attribDef, services, metaModel);
                    continue;
                }

                // For example, a map holding the add key with [a, b] and the remove key with [c]
                // gives valuesToAdd [a, b] and valuesToRemove [c]; other keys in that map are
                // ignored.
                if (IsAddOrRemoveObject(valueNode))
                {
                    ProcessAddOrRemoveObject(valueNode, valuesToAdd, valuesToRemove);
                }
                else if (IsTypeSpecificUpdate(valueNode))
                {
                    // Type-specific updates leave both lists empty, so the add and remove calls
                    // below do nothing for this attribute.
                    ProcessTypeSpecificUpdates(asset.Oid, attribDef, valueNode, services, metaModel);
                }
                else
                {
                    // Any other node, such as a single scalar or a list of scalars, is taken as
                    // values to add.
                    valuesToAdd.AddRange(valueNode.GetScalarValuesFromNode());
                }

                // For the same attribute, adds always run before removes.
                AddAttributeValues(asset, valuesToAdd, attribDef, services, metaModel);
                RemoveAttributeValues(asset, valuesToRemove, attribDef, services, metaModel);
            }

            // The main asset is saved once, after every attribute has been processed.
            SaveAndAcceptChanges(asset, services);
        }

        /// <summary>
        /// AcceptChanges is reached only after Save returns, so a failing Save leaves it uncalled.
        /// </summary>
        private static void SaveAndAcceptChanges(Asset asset, IServices services)
        {
            services.Save(asset, AssetRepositoryConstants.ServicesSaveComment);
            asset.AcceptChanges();
        }

        /// <summary>
        /// Rewrites text inside Text and LongText values and swaps whole values on relations,
        /// working on a copy of the asset loaded with only this attribute selected.
        /// </summary>
        private static void ProcessFindAndReplace(YamlNode node, Oid oid, IAttributeDefinition attribDef, IServices services)
        {
            YamlMappingNode findAndReplaceMappingNode = (YamlMappingNode)node;
            var find = findAndReplaceMappingNode[AssetRepositoryConstants.FindKey].ToString();
            var replace = findAndReplaceMappingNode[new YamlScalarNode(AssetRepositoryConstants.ReplaceKey)].ToString();

            Asset asset = GetAssetWithSelection(attribDef, oid, services);

            IList currentValues = asset.GetAttributeValues(attribDef);

            bool valueChanged = false;
            foreach (var attributeValue in currentValues)
            {
                switch (attribDef.AttributeType)
                {
                    case AttributeType.LongText:
                    case AttributeType.Text:
                        // Every occurrence is replaced: find "old" with replace "new" turns "old
                        // and old" into "new and new". The value is written only when something
                        // matched.
                        var valueString = attributeValue.ToString();
                        if (valueString.Contains(find))
                        {
                            var newValue = valueString.Replace(find, replace);
                            asset.SetAttributeValue(attribDef, newValue);
                            valueChanged = true;
                        }
                        break;
                    // A relation value must equal the find token exactly; it is removed and the
                    // replace text is added as given, without conversion through ValueFromObject.
                    case AttributeType.Relation:
                        if (attributeValue.ToString() == find)
                        {
                            asset.RemoveAttributeValue(attribDef, attributeValue.ToString());
                            asset.AddAttributeValue(attribDef, replace);
                            valueChanged = true;
                        }
                        break;
                    default:
                        // Any other attribute type aborts the whole update, and Update turns the
                        // exception into a failed result.
                        throw new InvalidOperationException(string.Format("Cannot process find and replace on Attribute of type ${0}", attribDef.AttributeType));
                }
            }

            // Nothing is saved when no value matched.
            if (valueChanged)
            {
                SaveAndAcceptChanges(asset, services);
            }
        }


        private static void ClearMultiValueRelation(Oid oid, IAttributeDefinition attribDef, IServices services, IMetaModel metaModel)
        {
            Asset asset = GetAssetWithSelection(attribDef, oid, services);

            // Current values are turned into strings and passed through RemoveAttributeValues, so
            // read-only relations are cleared through their reciprocal side as well.
            var valuesToRemove = asset.GetAttributeValues(attribDef).Cast<object>().Select(o => o.ToString()).ToArray();
            RemoveAttributeValues(asset, valuesToRemove, attribDef, services, metaModel);
            SaveAndAcceptChanges(asset, services);
        }

        /// <summary>
        /// Each raw value is converted once. It is then either set on the asset or, for a read-only
        /// attribute, written as the reciprocal relation on the related asset, pointing back to
        /// this asset's OID.
        /// </summary>
        private static void AddAttributeValues(Asset asset, IEnumerable<string> valuesToAdd, IAttributeDefinition attribDef, IServices services, IMetaModel metaModel)
        {
            foreach (var valueToAdd in valuesToAdd)
            {
                object value = ValueFromObject(attribDef, valueToAdd);
                // A read-only attribute can't be set on this asset, so the link is made from the
                // related asset's side; without a reciprocal relation the update fails.
                if (attribDef.IsReadOnly)
                {
                    if (attribDef.ReciprocalRelation != null)
                    {
                        SetRelatedAssetReciprocalRelationAttributeValue(attribDef, valueToAdd, asset.Oid, services, metaModel);
                    }
                    else
                    {
                        throw new InvalidOperationException($"Could not add related Asset with OID {value} because the relation {attribDef} does not have a ReciprocalRelation.");
                    }
                }
                else
                {
                    SetAttributeValue(asset, attribDef, value);
                }
            }
        }

        /// <summary>
        /// An empty collection does nothing. Writable attributes drop all given values in one call,
        /// while read-only ones are detached by setting the reciprocal relation on each related
        /// asset to an empty string.
        /// </summary>
        private static void RemoveAttributeValues(Asset asset, ICollection<string> valuesToRemove, IAttributeDefinition attribDef, IServices services, INameResolver metaModel)
        {
            if (valuesToRemove.Count > 0)
            {
                if (!attribDef.IsReadOnly)
                {
                    asset.RemoveAttributeValues(attribDef, valuesToRemove.Select(v => ValueFromObject(attribDef, v)).ToList());
                }
                else
                {
                    if (attribDef.ReciprocalRelation != null)
                    {
                        foreach (var value in valuesToRemove)
                        {
                            SetRelatedAssetReciprocalRelationAttributeValue(attribDef, value, string.Empty, services, metaModel);
                        }
                    }
                    else
                    {
                        throw new InvalidOperationException($"Could not remove relationship from Asset with OID {asset.Oid.Token} because the relation {attribDef} does not have a ReciprocalRelation.");
                    }
                }
            }
        }

        /// <summary>
        /// Loads the related asset named by oidToken, sets its reciprocal attribute to newValue and
        /// saves it at once, separately from the main asset.
        /// </summary>
        private static void SetRelatedAssetReciprocalRelationAttributeValue(IAttributeDefinition attribDef, string oidToken, object newValue, IServices services, INameResolver metaModel)
        {
            Asset asset = GetAsset(attribDef, oidToken, services, metaModel);
            asset.SetAttributeValue(attribDef.ReciprocalRelation, newValue);
            SaveAndAcceptChanges(asset, services);
        }

        /// <summary>
        /// The raw token goes through the same relation conversion as other values before the asset
        /// is looked up.
        /// </summary>
        private static Asset GetAsset(IAttributeDefinition attribDef, string oidToken, IRetrieveData services, INameResolver metaModel)
        {
            var value = ValueFromObject(attribDef, oidToken);
            return GetAssetByOid(value, services, metaModel);
        }

        private static Asset GetAssetByOid(object oidToken, IRetrieveData services, INameResolver metaModel)
        {
            Oid oid = Oid.FromToken(oidToken.ToString(), metaModel);
            Query2 query = new Query2(oid);
            // Deleted assets are included, so relation targets and the updated asset can still be
            // found after deletion.
            query.ConsiderDeleted = true;
            QueryResult queryResult = services.Retrieve(query);
            Asset asset = queryResult.GetOnlyAsset();
            return asset;
        }

        /// <summary>
        /// Unlike GetAssetByOid, this query selects the given attribute so its current values are
        /// loaded, and it does not set ConsiderDeleted.
        /// </summary>
        private static Asset GetAssetWithSelection(IAttributeDefinition attribDef, Oid oid, IRetrieveData services)
        {
            Query2 query = new Query2(oid);
            query.Selection.Add(attribDef);
            QueryResult queryResult = services.Retrieve(query);
            Asset asset = queryResult.GetOnlyAsset();
            return asset;
        }

        /// <summary>
        /// A multi-value attribute gains the value next to its existing ones; a single-value
        /// attribute has it overwritten.
        /// </summary>
        private static void SetAttributeValue(Asset asset, IAttributeDefinition attribDef, object value)
        {
            if (attribDef.IsMultivalue)
            {
                asset.AddAttributeValue(attribDef, value);
            }
            else
            {
                asset.SetAttributeValue(attribDef, value);
            }
        }

        /// <summary>
        /// Only relation attributes are converted; every other type keeps the raw string.
        /// </summary>
        private static object ValueFromObject(IAttributeDefinition attribDef, string rawValue)
        {
            switch (attribDef.AttributeType)
            {
                case AttributeType.Relation:
                    try
                    {
                        return attribDef.Coerce(rawValue);
                    }
                    catch (OidException)
                    {
                        // When Coerce rejects the text with an OidException, the text is taken as
                        // the name of an asset of the related type and wrapped in a Moniker.
                        return Moniker.FromName(attribDef.RelatedAssetType, rawValue);
                    }
                default:
                    return rawValue;
            }
        }

        /// <summary>
        /// True only for a map that holds both the find key and the replace key.
        /// </summary>
        private static bool IsFindAndReplace(YamlNode node)
        {
            return node.IsMapContainingKeys(new[] { AssetRepositoryConstants.FindKey, AssetRepositoryConstants.ReplaceKey });
        }

        /// <summary>
        /// True for a map holding at least one of the add and remove keys.
        /// </summary>
        private static bool IsAddOrRemoveObject(YamlNode node)
        {
            return node.IsMapContainingAnyMatchingKey(new[] { AssetRepositoryConstants.AddKey, AssetRepositoryConstants.RemoveKey });
        }

        /// <summary>
        /// This runs only after the find/replace and add/remove tests, so it catches every other
        /// mapping.
        /// </summary>
        private static bool IsTypeSpecificUpdate(YamlNode node)
        {
            return node is YamlMappingNode;
        }

        private static void ProcessAddOrRemoveObject(YamlNode node, List<string> valuesToAdd, List<string> valuesToRemove)
        {
            YamlMappingNode addOrRemoveObject = (YamlMappingNode)node;

            foreach (var childsKeyValuePair in addOrRemoveObject)
            {
                if (childsKeyValuePair.Key.ToString() == AssetRepositoryConstants.AddKey)
                {
                    valuesToAdd.AddRange(childsKeyValuePair.Value.GetScalarValuesFromNode());
                }
                else if (childsKeyValuePair.Key.ToString() == AssetRepositoryConstants.RemoveKey)
                {
                    valuesToRemove.AddRange(childsKeyValuePair.Value.GetScalarValuesFromNode());
                }
            }
        }

        /// <summary>
        /// The updater is chosen by attribute type and receives the OID directly; the main asset is
        /// not modified here.
        /// </summary>
        private static void ProcessTypeSpecificUpdates(Oid oid, IAttributeDefinition attribDef, YamlNode node, IServices services, IMetaModel metaModel)
        {
            IBulkAttributeTypeUpdater attributeUpdater = BulkAttributeTypeUpdaters.FindUpdaterForAttributeType(attribDef.AttributeType);
            YamlMappingNode map = node as YamlMappingNode;

            var attributes = new Dictionary<string, object>();
            // Only the first key/value pair of the map is passed on, with its value turned into a
            // string; any further pairs are ignored.
            attributes.Add(map.First().Key.ToString(), map.First().Value.ToString());

            attributeUpdater.Update(oid, attribDef, attributes);
        }
    }
}
