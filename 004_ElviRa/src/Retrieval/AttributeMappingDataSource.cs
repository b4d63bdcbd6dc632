/*
 * Maps one named attribute from an asset. GetSelection resolves the name against the asset type,
 * falling back to the meta model, and remembers the definition it finds. GetValue reads that
 * remembered definition from each asset, so GetSelection must run before GetValue.
 */
using System.Collections.Generic;
using ElviRa.Meta;

namespace ElviRa.Retrieval {
    internal class AttributeMappingDataSource : IMappingDataSource {
        private readonly IMetaModel _meta;
        private readonly string _attributeDefinitionName;
        private IAttributeDefinition _attributeDefinition;

        public AttributeMappingDataSource(string attributeDefinitionName, IMetaModel meta) {
            _attributeDefinitionName = attributeDefinitionName;
            _meta = meta;
        }

        public IEnumerable<IAttributeDefinition> GetSelection(IAssetType assetType) {
            if (!assetType.TryGetAttributeDefinition(_attributeDefinitionName, out _attributeDefinition)) {
                _attributeDefinition = _meta.GetAttributeDefinition(_attributeDefinitionName);
            }

            return new[] { _attributeDefinition };
        }

        public object GetValue(Asset asset) {
            var attribute = asset.GetAttribute(_attributeDefinition);
            if(attribute == null) return null;
            // A multivalue attribute yields its whole Values collection; any other attribute
            // yields its single Value.
            return attribute.Definition.IsMultivalue ? (object)attribute.Values : attribute.Value;
        }
    }
}
