// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the
// assets its services keep, in memory, each as the versions its saves made, one moment (audit id)
// per save batch.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElviRa.Meta
{
    internal class AssetStore
    {
        private readonly MetaModel _meta;
        private readonly Dictionary<int, AssetRecord> _records = new Dictionary<int, AssetRecord>();
        private readonly List<Audit> _audits = new List<Audit>();
        private readonly Dictionary<int, Audit> _auditsById = new Dictionary<int, Audit>();
        private int _lastKey = 1000;

        public AssetStore(MetaModel meta)
        {
            _meta = meta;
        }

        public IEnumerable<AssetRecord> Records => _records.Values;

        public AssetRecord Find(Oid oid)
        {
            return !oid.IsNull && oid.Key is int key && _records.TryGetValue(key, out var record) && record.AssetType.Is(oid.AssetType) ? record : null;
        }

        /// <summary>
        /// The asset as it stood at the moment (null: now); null when it did not exist then.
        /// </summary>
        public AssetView ViewOf(Oid oid, int? moment)
        {
            var record = Find(oid);
            var version = record?.VersionAt(moment);
            return version == null ? null : new AssetView(this, record, version, moment);
        }

        /// <summary>
        /// Starts a save batch: its moment is the id of a new audit, the relational store's when the
        /// audit was recorded there.
        /// </summary>
        public Audit BeginAudit(Oid changedBy, string comment, DateTime changeDateUtc, int? id)
        {
            var audit = new Audit(id ?? (_audits.Count == 0 ? 1 : _audits[_audits.Count - 1].ID + 1), changedBy, changeDateUtc, comment);
            _audits.Add(audit);
            _auditsById.Add(audit.ID, audit);
            return audit;
        }

        public Audit AuditOf(int moment) => _auditsById[moment];

        public AssetRecord Create(AssetType assettype)
        {
            var record = new AssetRecord(++_lastKey, assettype);
            _records.Add(record.Key, record);
            return record;
        }

        /// <summary>
        /// The moment in force at a time: the last audit made at or before it.
        /// </summary>
        public int MomentAt(DateTime utc)
        {
            var audit = _audits.LastOrDefault(candidate => candidate.ChangeDateUTC <= utc);
            return audit == null ? 0 : audit.ID;
        }
    }

    internal class Audit
    {
        public Audit(int id, Oid changedBy, DateTime changeDateUtc, string comment)
        {
            ID = id;
            ChangedBy = changedBy;
            ChangeDateUTC = changeDateUtc;
            Comment = comment;
        }

        public int ID { get; }
        public Oid ChangedBy { get; }
        public DateTime ChangeDateUTC { get; }
        public string Comment { get; }
    }

    internal class AssetRecord
    {
        public AssetRecord(int key, AssetType assettype)
        {
            Key = key;
            AssetType = assettype;
        }

        public int Key { get; }

        public AssetType AssetType { get; }

        public List<AssetVersion> Versions { get; } = new List<AssetVersion>();

        public AssetVersion Current => Versions.LastOrDefault();

        public AssetVersion VersionAt(int? moment)
        {
            return moment == null ? Current : Versions.LastOrDefault(version => version.Moment <= moment.Value);
        }
    }

    internal class AssetVersion
    {
        public AssetVersion(int moment, Dictionary<string, object> values)
        {
            Moment = moment;
            Values = values;
        }

        public int Moment { get; }

        /// <summary>
        /// Stored values by storage key; a multi-valued attribute holds a list.
        /// </summary>
        public Dictionary<string, object> Values { get; }
    }

    /// <summary>
    /// One version of an asset as a query reads it, at the moment the query looks at (null: now).
    /// </summary>
    internal class AssetView
    {
        public AssetView(AssetStore store, AssetRecord record, AssetVersion version, int? moment)
        {
            Store = store;
            Record = record;
            Version = version;
            Moment = moment;
        }

        public AssetStore Store { get; }
        public AssetRecord Record { get; }
        public AssetVersion Version { get; }
        public int? Moment { get; }

        public Oid Oid => new Oid(Record.AssetType, Record.Key, Version.Moment);

        /// <summary>
        /// The version before this one, or Oid.Null for the first.
        /// </summary>
        public Oid Prior
        {
            get
            {
                int index = Record.Versions.IndexOf(Version);
                return index > 0 ? new Oid(Record.AssetType, Record.Key, Record.Versions[index - 1].Moment) : Oid.Null;
            }
        }

        public AssetState State => (AssetState)Read(Record.AssetType.GetAttributeDefinition("AssetState"));

        public object Read(IAttributeDefinition definition) => ((AttributeDefinition)definition).Read(this);
    }
}
