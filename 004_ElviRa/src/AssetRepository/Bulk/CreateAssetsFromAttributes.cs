/*
 * Builds and saves one asset from a JSON-like attribute object and returns its Oid in momentless
 * form. Create looks up the asset type and reads the scalar properties. It then makes either a
 * plain StandardAsset or, when a context Oid token is present, an asset obtained from services for
 * that context. Scalar properties are applied first, with the asset type name and context keys
 * skipped, then each string item of each array property is added as a value, and only after both
 * passes is the asset saved. ValueFromObject is shared by both passes to turn raw text into
 * attribute values.
 */
namespace ElviRa.AssetRepository.Bulk
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using ElviRa.AssetRepository.Helpers;
    using Meta;
    using Newtonsoft.Json.Linq;

    internal static class CreateAssetsFromAttributes
    {
        /// <summary>
        /// Returns the text of the first property with the given name, or null when no property
        /// matches.
        /// </summary>
        private static string GetPropertyValueOrNull(IEnumerable<JProperty> properties, string propertyName)
        {
            return properties
                .Where(prop => prop.Name == propertyName)
                .Select(prop => prop.Value.ToString())
                .FirstOrDefault();
        }

        public static Oid Create(string assetTypeName, object attributes, IMetaModel metaModel, IServices services)
        {
            var assetType = metaModel.GetAssetType(assetTypeName);
            var scalarProperties = JsonHelper.GetScalarProperties(attributes);
            // The context token decides below how the asset is constructed; it is not written as
            // an attribute value later.
            var contextOidToken = GetPropertyValueOrNull(scalarProperties, AssetRepositoryConstants.ContextOid);

            Asset asset;
            if (contextOidToken == null)
            {
                asset = new StandardAsset(assetType);
            }
            else
            {
                var contextOid = Oid.FromToken(contextOidToken, metaModel);
                asset = services.GetNewAsset(assetType, contextOid);
            }

            // Scalars are set before array items are added, and nothing is persisted until Save,
            // so an exception in either pass leaves the asset unsaved.
            SetScalarAttributeValues(scalarProperties, asset);
            ProcessArrayAttributes(asset, attributes, services);
            ((IAssetSaver)services).Save(asset);

            return asset.Oid.Momentless;
        }

        private static void ProcessArrayAttributes(Asset parentAsset, object attributes, IAssetSaver services)
        {
            var arrayProperties = JsonHelper.GetArrayProperties(attributes);

            foreach (var property in arrayProperties)
            {
                var attributeName = property.Name;
                // Each array element is added separately through AddAttributeValue, so an array of
                // three strings contributes three values to the same attribute.
                foreach (dynamic item in property.Value)
                {
                    // Only JValue items wrapping a string are accepted; numbers, nested objects or
                    // nested arrays reach the throw below and abort the whole Create before
                    // saving.
                    if ((item as JValue)?.Value is string)
                    {
                        var attributeDefinition = parentAsset.AssetType.GetAttributeDefinition(attributeName);
                        var value = ValueFromObject(attributeDefinition, item);
                        parentAsset.AddAttributeValue(attributeName, value);
                    }
                    else
                    {
                        throw new InvalidOperationException(string.Format("Unable to process item of type {0}", item.GetType()));
                    }
                }
            }
        }

        private static void SetScalarAttributeValues(IEnumerable<JProperty> properties, Asset asset)
        {
            foreach (var property in properties)
            {
                SetScalarAttributeValue(property, asset);
            }
        }

        private static void SetScalarAttributeValue(JProperty prop, Asset asset)
        {
            var attributeName = prop.Name;
            // Both keys steer construction in Create rather than describing the asset, so they are
            // not written as values.
            if (attributeName == AssetRepositoryConstants.AssetTypeName) return;
            if (attributeName == AssetRepositoryConstants.ContextOid) return;

            var attributeDefinition = asset.AssetType.GetAttributeDefinition(attributeName);
            var value = ValueFromObject(attributeDefinition, prop.Value);

            // Multi-value attributes gain the value alongside any existing ones, while
            // single-value attributes have theirs replaced.
            if (attributeDefinition.IsMultivalue)
            {
                asset.AddAttributeValue(attributeDefinition, value);
                return;
            }

            asset.SetAttributeValue(attributeDefinition, value);
        }

        /// <summary>
        /// Non-relation attributes get the raw text unchanged. For relations the text is first
        /// coerced as an Oid token; if that throws OidException, it is instead wrapped in a Moniker
        /// for the related asset type, so either a token or a name can identify the target.
        /// </summary>
        private static object ValueFromObject(IAttributeDefinition attribDef, object rawValue)
        {
            if (attribDef.AttributeType != AttributeType.Relation)
            {
                return rawValue.ToString();
            }

            try
            {
                return attribDef.Coerce(rawValue.ToString());
            }
            catch (OidException)
            {
                return Moniker.FromName(attribDef.RelatedAssetType, rawValue.ToString());
            }
        }
    }
}
