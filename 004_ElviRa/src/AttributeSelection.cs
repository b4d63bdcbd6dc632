using System.Collections.Generic;
using System.Linq;

namespace ElviRa
{
    /// <summary>
    /// The attributes a query reads, in order. The token joins their tokens with commas.
    /// </summary>
    public class AttributeSelection : List<IAttributeDefinition>
    {
        public AttributeSelection()
        {
        }

        public AttributeSelection(IEnumerable<IAttributeDefinition> definitions) : base(definitions)
        {
        }

        public AttributeSelection(params IAttributeDefinition[] definitions) : base(definitions)
        {
        }

        /// <summary>
        /// Names or tokens separated by commas, each resolved on the asset type.
        /// </summary>
        public AttributeSelection(string token, IAssetType assettype)
        {
            if (string.IsNullOrEmpty(token))
                return;
            foreach (var name in token.Split(','))
                Add(assettype.GetAttributeDefinition(name.Trim()));
        }

        public void Add(IEnumerable<IAttributeDefinition> definitions)
        {
            AddRange(definitions);
        }

        public string Token => string.Join(",", this.Select(definition => definition.Token));
    }
}
