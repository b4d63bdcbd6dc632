// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the
// select statement the metamodel hands out for reading assets of one type directly.
using ElviRa.Data;

namespace ElviRa.Meta
{
    public interface ISelectStatement
    {
        void Select(IAttributeDefinition definition);
        void Where(bool polarity, IAttributeDefinition definition, object value);
        AssetList Execute(IDataStore dataStore);
    }

    internal class AssetSelectStatement : ISelectStatement
    {
        private readonly MetaModel _meta;
        private readonly Query2 _query;

        public AssetSelectStatement(MetaModel meta, IAssetType assettype, bool considerDeleted, object momentslice)
        {
            _meta = meta;
            _query = new Query2(assettype) { ConsiderDeleted = considerDeleted, MomentSlice = momentslice };
        }

        public void Select(IAttributeDefinition definition) => _query.Select(definition);

        public void Where(bool polarity, IAttributeDefinition definition, object value)
        {
            if (polarity)
                _query.Include(definition, value);
            else
                _query.Exclude(definition, value);
        }

        public AssetList Execute(IDataStore dataStore) => new QueryEngine(_meta.Store).Retrieve(_query).Assets;
    }
}
