/*
 * Turns in-memory asset changes into updates on a shared batch and, once the batch has run, marks
 * the assets saved. Subclasses call CreateAssetUpdate for each asset while the batch is being
 * built. Execute then hands the whole batch to the services object and calls Accept, where each
 * subclass copies the resulting Oid back and accepts the asset's changes.
 */
using ElviRa.ServiceHost.Core;

namespace ElviRa
{
    internal abstract class BatchSaveBase
    {
        private readonly IBatch _batch;
        private readonly Services _services;

        protected BatchSaveBase(IBatch batch, Services services)
        {
            _batch = batch;
            _services = services;
        }

        public IBatch Batch { get { return _batch; } }

        /// <summary>
        /// Accept runs only after the update call returns, so if that call throws, the assets keep
        /// their pending changes.
        /// </summary>
        public void Execute()
        {
            _services.ExecuteUpdateAndProcessResults(_batch);
            Accept();
        }

        protected struct AssetUpdate
        {
            public Asset Asset;
            public IBatchUpdate Update;
        }

        /// <summary>
        /// Rejects a view-only asset before any update is opened on the batch, then writes only the
        /// changed attributes into the new update.
        /// </summary>
        protected AssetUpdate CreateAssetUpdate(Asset asset)
        {
            EnsureAssetUpdatable(asset);
            AssetUpdate result = new AssetUpdate
            {
                Asset = asset,
                Update = _batch.Update(asset.AssetType, asset.Oid)
            };
            UpdateAttributes(asset, result.Update);
            return result;
        }

        private static void EnsureAssetUpdatable(Asset asset)
        {
            if (asset.IsViewOnly)
            {
                throw new DataException("Cannot save a view-only asset " + asset.Oid.Token);
            }
        }

        private void UpdateAttributes(Asset asset, IBatchUpdate update)
        {
            foreach (IAttribute attribute in asset.Attributes)
            {
                UpdateAttribute(attribute, update);
            }
        }

        private void UpdateAttribute(IAttribute attribute, IBatchUpdate update)
        {
            if (!attribute.HasChanged)
            {
                return;
            }

            IAttributeDefinition attributedef = attribute.Definition;
            if (!attributedef.IsMultivalue)
            {
                update.SetValue(attributedef, attribute.NewValue);
            }
            else if (attribute.HasAssigned)
            {
                // An assignment puts no value on this asset's update; instead each assigned asset
                // gets its own batch update, which sets the reciprocal relation to this update's
                // OID.
                foreach (Oid assignedOid in attribute.AssignedValues)
                {
                    IBatchUpdate assignUpdate = _batch.Update(assignedOid.AssetType, assignedOid);
                    assignUpdate.SetValue(attribute.Definition.ReciprocalRelation, update.OID);
                }
            }
            else
            {
                // Any other multivalue change is sent as the sets of removed and added values
                // rather than as the whole list.
                update.SetValues(attributedef, false, attribute.RemovedValues, attribute.AddedValues);
            }
        }

        protected abstract void Accept();
    }
}
