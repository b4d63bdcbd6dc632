// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): an
// operation of an asset type, which moves the asset to another state.
using System.Collections;

namespace ElviRa.Meta
{
    internal class Operation : IOperation
    {
        private readonly AssetType _assettype;

        public Operation(AssetType assettype, string name, AssetState targetState)
        {
            _assettype = assettype;
            Name = name;
            TargetState = targetState;
        }

        public string Name { get; }

        public string Token => _assettype.Token + "." + Name;

        public AssetState TargetState { get; }

        /// <summary>
        /// No validator: the stand-in allows an operation in every state.
        /// </summary>
        public IAttributeDefinition ValidatorAttribute => null;

        public void Execute(Oid oid, IServices services, IDictionary args, string comment)
        {
            var asset = new StandardAsset(oid.Momentless);
            asset.SetAttributeValue(_assettype.GetAttributeDefinition("AssetState"), TargetState);
            services.Save(asset, comment);
        }
    }
}
