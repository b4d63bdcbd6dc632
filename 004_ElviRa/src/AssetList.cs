using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa
{
    /// <summary>
    /// Assets in query order; each may hold its own children when the query was a tree.
    /// TotalAvailable is the count before paging.
    /// </summary>
    public class AssetList : IEnumerable<Asset>
    {
        private readonly List<Asset> _assets = new List<Asset>();

        public int Count => _assets.Count;

        public int TotalAvailable { get; set; }

        public Asset this[int index] => _assets[index];

        /// <summary>
        /// The asset with this Oid, compared without moments; null when there is none.
        /// </summary>
        public Asset this[Oid oid]
        {
            get
            {
                var momentless = oid.Momentless;
                return _assets.Find(asset => asset.Oid.Momentless == momentless);
            }
        }

        public void Add(Asset asset)
        {
            _assets.Add(asset);
        }

        public void ForEach(Action<Asset> action)
        {
            _assets.ForEach(action);
        }

        /// <summary>
        /// Visits every asset, parents before their children, with the parent (null at the top)
        /// and the depth (0 at the top).
        /// </summary>
        public void Recurse(Action<Asset, Asset, int> visit)
        {
            Recurse(visit, null, 0);
        }

        private void Recurse(Action<Asset, Asset, int> visit, Asset parent, int depth)
        {
            foreach (var asset in _assets)
            {
                visit(asset, parent, depth);
                asset.Children.Recurse(visit, asset, depth + 1);
            }
        }

        public IEnumerator<Asset> GetEnumerator() => _assets.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
