/*
 * Extension helpers on Asset: read an attribute as a string, test an operation's validator
 * attribute, and copy one attribute from another asset.
 */
using System;
using ElviRa.Meta;
using DB = ElviRa.Data;

namespace ElviRa.Extensions {
    public static class AssetExtensions {
        public static String GetStringValue(this Asset asset, IAttributeDefinition attributeDefinition) {
            return (String)new DB.Str(asset.GetAttribute(attributeDefinition).Value);
        }

        public static bool Can(this Asset asset, string operation) {
            IOperation op;
            // False if the asset type lacks the operation; otherwise the validator's value is cast
            // to bool.
            return asset.AssetType.TryGetOperation(operation, out op)
                && (bool)asset.GetAttributeValue(op.ValidatorAttribute);
        }

        public static void InsersectingCopy(this Asset assetToSet, String name, Asset sourceAsset) {
            IAttribute attribute = sourceAsset.GetAttribute(name);
            if(attribute.Definition.IsMultivalue) {
                assetToSet.AddAttributeValues(name, attribute.Values);
            } else {
                object value = attribute.Value;
                // Database null and Oid.Null are skipped, leaving any existing target value
                // untouched.
                if(DB.Null != value && Oid.Null != value)
                    assetToSet.SetAttributeValue(name, value);
            }
        }
    }
}
