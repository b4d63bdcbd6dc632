/*
 * Saves one asset through a batch. The update is built in the constructor, so a view-only asset
 * throws at construction. Accept later writes back that asset's Oid and accepts its changes.
 */
using ElviRa.ServiceHost.Core;

namespace ElviRa
{
    internal class SingleBatchSave : BatchSaveBase
    {
        private readonly AssetUpdate _assetUpdate;

        public SingleBatchSave(IBatch batch, Services services, Asset asset)
            : base(batch, services)
        {
            _assetUpdate = CreateAssetUpdate(asset);
        }

        protected override void Accept()
        {
            _assetUpdate.Asset.Oid = _assetUpdate.Update.AssetOid;
            _assetUpdate.Asset.AcceptChanges();
        }
    }
}
