/*
 * Maps each pair of context and target asset types to the relation attribute that links them. The
 * map is parsed from and written back to a token of pipe-separated entries, each a comma-separated
 * triple of context type, target type and relation tokens. Lookups for pairs not in the map fall
 * back to the target type's primary relation toward the context type.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Meta;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa
{
    public class ContextMap
    {
        private readonly IDictionary<Pair<IAssetType, IAssetType>, Entry> _entries;

        /// <summary>
        /// A null or empty token yields the shared empty dictionary instead of parsing, so such a
        /// map answers every lookup through the fallback.
        /// </summary>
        public ContextMap(string token, IMetaModel meta) =>
            _entries = (string.IsNullOrEmpty(token) ? null : token.Split('|').Select(s => new Entry(s, meta)).ToDictionary(entry => entry.Key())) ?? EmptyDictionary<Pair<IAssetType, IAssetType>, Entry>.Default;

        public IAttributeDefinition this[IAssetType contextType, IAssetType targetType] =>
            _entries.TryGetValue(new Pair<IAssetType, IAssetType>(contextType, targetType), out var result) ?
                result.Relation : targetType.PrimaryRelation(contextType);

        public string Token => _entries.Values.Join("|");

        private sealed class Entry
        {
            public readonly IAssetType ContextType;
            public readonly IAssetType TargetType;
            public readonly IAttributeDefinition Relation;

            public Entry(string token, IMetaModel meta)
            {
                var split = token.Split(',');
                ContextType = meta.GetAssetType(split[0]);
                TargetType = meta.GetAssetType(split[1]);
                Relation = meta.GetAttributeDefinition(split[2]);
            }

            /// <summary>
            /// Writes the same triple format the constructor parses, which is what Token joins with
            /// pipes for each entry.
            /// </summary>
            public override string ToString() => $"{ContextType.Token},{TargetType.Token},{Relation.Token}";
            public Pair<IAssetType, IAssetType> Key() => new(ContextType, TargetType);
        }
    }
}
