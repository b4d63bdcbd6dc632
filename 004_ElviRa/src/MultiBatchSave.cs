/*
 * Collects any number of assets into one batch. Each SaveAsset call builds that asset's update,
 * remembers it and returns it to the caller. After Execute runs the batch, Accept copies each
 * update's AssetOid onto its asset and accepts the asset's changes, in the order the assets were
 * added.
 */
using System.Collections.Generic;

using ElviRa.ServiceHost.Core;

namespace ElviRa
{
    internal class MultiBatchSave : BatchSaveBase, Services.IBatchSave
    {
        private readonly IList<AssetUpdate> _assetUpdates = new List<AssetUpdate>();

        public MultiBatchSave(IBatch batch, Services services)
            : base(batch, services)
        {
        }

        public IBatchUpdate SaveAsset(Asset asset)
        {
            AssetUpdate assetUpdate = CreateAssetUpdate(asset);
            _assetUpdates.Add(assetUpdate);
            return assetUpdate.Update;
        }

        protected override void Accept()
        {
            foreach (AssetUpdate assetUpdate in _assetUpdates)
            {
                assetUpdate.Asset.Oid = assetUpdate.Update.AssetOid;
                assetUpdate.Asset.AcceptChanges();
            }
        }
    }
}
