/*
 * Moves an asset's rank attribute so that it sits just before or just after another asset's rank,
 * as one bulk update step. Update takes the action and the target token from its arguments. It
 * fetches both assets in a single query, derives the new rank from the target's current rank
 * value, and saves the updated asset.
 */
using System.Collections.Generic;
using System.Linq;
using ElviRa.Meta;
using ElviRa.Utility.Extensions;

namespace ElviRa.AssetRepository.Bulk.Updaters
{
    public class RankAttributeTypeUpdater : IBulkAttributeTypeUpdater
    {
        private IMetaModel _metaModel;
        private IServices _services;

        public AttributeType AttributeType { get { return AttributeType.Rank; } }

        public RankAttributeTypeUpdater(IMetaModel metaModel, IServices services)
        {
            _metaModel = metaModel;
            _services = services;
        }

        public void Update(Oid assetToUpdateOid, IAttributeDefinition attribDef, IDictionary<string, object> args)
        {
            // Only the first entry of args is used: its key is the action and its value is the
            // target's oid token.
            var action = args.Keys.First();
            var targetToken = args.Values.First().ToString();
            var otherOid = Oid.FromToken(targetToken, _metaModel);

            // When the definition has a Base, that base attribute is queried and written;
            // otherwise the definition itself is used.
            var attribDefBase = attribDef.Base ?? attribDef;
            // Nothing is read or saved unless both the asset and the target are of the attribute's
            // asset type.
            if ((assetToUpdateOid.AssetType.Is(attribDefBase.AssetType)) && otherOid.AssetType.Is(attribDefBase.AssetType))
            {
                var query = new Query2(assetToUpdateOid.AssetType.Root);
                query.Selection.Add(attribDefBase);
                query.Filter2.AddOperatorTerm(OpType.In, true, assetToUpdateOid.AssetType.Root.IDAttribute,
                                                    new[] { assetToUpdateOid,
                                                    otherOid });
                var result = _services.Retrieve(query);
                var assetToUpdate = result.Assets[assetToUpdateOid];
                var targetAsset = result.Assets[otherOid];
                var rank = new Rank(targetAsset.GetAttributeValue(attribDefBase));

                // The match ignores case, so "Before" also counts; any action other than "before"
                // places the asset after the target.
                var newRank = action.EqualsIgnoringCase("before") ? rank.Before : rank.After;
                assetToUpdate.SetAttributeValue(attribDefBase, newRank);
                _services.Save(assetToUpdate, AssetRepositoryConstants.ServicesSaveComment);

            }
        }
    }
}
