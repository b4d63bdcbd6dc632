// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the asset
// services. They answer queries and keep saves in the metamodel's in-memory store; a save goes
// through ElviRa's own batch-save classes and the host's save batch.
using System.Collections.Generic;
using ElviRa.Data;
using ElviRa.Domain;
using ElviRa.Meta;
using ElviRa.ServiceHost.Core;

namespace ElviRa
{
    public interface IRetrieveData
    {
        QueryResult Retrieve(IQuery2 query);

        /// <summary>
        /// An unsaved asset; with a context Oid, related to it through the type's primary relation.
        /// </summary>
        Asset GetNewAsset(IAssetType assettype, Oid context);
    }

    public interface IAssetSaver
    {
        Oid Save(Asset asset);
        Oid Save(Asset asset, string comment);
    }

    public interface IServices : IRetrieveData, IAssetSaver
    {
    }

    /// <summary>
    /// Services acting for one member (Oid.Null: the system). Saves are also audited in the
    /// relational store when there is one. Roles come from the permission store (ElviRa's
    /// SecurityModel) when there is one, else from the member's default role.
    /// </summary>
    public class Services : IServices
    {
        private readonly MetaModel _meta;
        private readonly IDataStore _dataStore;
        private readonly IPermissionStore _permissions;
        private readonly Oid _member;

        public Services(IMetaModel metaModel, IDataStore dataStore, IPermissionStore permissions, Oid member)
        {
            _meta = (MetaModel)metaModel;
            _dataStore = dataStore;
            _permissions = permissions;
            _member = member ?? Oid.Null;
        }

        public interface IBatchSave
        {
            IBatchUpdate SaveAsset(Asset asset);
            void Execute();
        }

        public enum SaveReason
        {
            Change,
            Login
        }

        public QueryResult Retrieve(IQuery2 query) => new QueryEngine(_meta.Store).Retrieve(query);

        public Asset GetNewAsset(IAssetType assettype, Oid context)
        {
            var asset = new StandardAsset(assettype);
            if (context != null && !context.IsNull)
            {
                var relation = assettype.PrimaryRelation(context.AssetType)
                    ?? throw new MetaException("No relation to " + context.AssetType.Token, assettype.Token);
                asset.SetAttributeValue(relation, context.Momentless);
            }
            return asset;
        }

        public Oid Save(Asset asset) => Save(asset, SaveReason.Change, null);

        public Oid Save(Asset asset, string comment) => Save(asset, SaveReason.Change, comment);

        /// <summary>
        /// Saves the asset's changes in one batch and gives back its Oid at the new moment.
        /// </summary>
        public Oid Save(Asset asset, SaveReason reason, string comment)
        {
            new SingleBatchSave(new AssetSaveBatch(comment), this, asset).Execute();
            return asset.Oid;
        }

        /// <summary>
        /// Gathers the saves of several assets into one batch: one moment for all of them.
        /// </summary>
        public IBatchSave CreateBatchSave(string comment) => new MultiBatchSave(new AssetSaveBatch(comment), this);

        public void ExecuteUpdateAndProcessResults(IBatch batch)
        {
            ((AssetSaveBatch)batch).Execute(_meta.Store, _member, _dataStore);
        }

        public IRole GetEffectiveRole(Oid member, Oid scope)
        {
            if (_permissions != null)
                return _permissions.GetEffectiveRole(member, scope);
            var memberview = _meta.Store.ViewOf(member, null) ?? throw new AssetMissingException();
            var scopeview = _meta.Store.ViewOf(scope, null) ?? throw new AssetMissingException();
            var role = (Oid)memberview.Read(member.AssetType.GetAttributeDefinition("DefaultRole"));
            var owner = member.Momentless.Equals(scopeview.Read(scope.AssetType.GetAttributeDefinition("Owner")));
            return role.IsNull ? Role.Null : new Role(role, owner);
        }
    }
}
