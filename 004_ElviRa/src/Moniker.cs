namespace ElviRa
{
    /// <summary>
    /// Refers to an asset by its name instead of its Oid; the services resolve it to the asset of
    /// that type with that Name when the referring asset is saved.
    /// </summary>
    public sealed class Moniker
    {
        private Moniker(IAssetType assettype, string name)
        {
            AssetType = assettype;
            Name = name;
        }

        public IAssetType AssetType { get; }

        public string Name { get; }

        public static Moniker FromName(IAssetType assettype, string name) => new Moniker(assettype, name);

        public override bool Equals(object obj) => obj is Moniker other && other.AssetType == AssetType && other.Name == Name;

        public override int GetHashCode() => Name.GetHashCode();

        public override string ToString() => Name;
    }
}
