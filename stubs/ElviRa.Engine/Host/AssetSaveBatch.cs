// Stand-in for the host program's save batch (not part of this product's code): collects the
// updates of a save and applies them to the engine stand-in's store under one new moment.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Data;
using ElviRa.Meta;
using ElviRa.Relational;

namespace ElviRa.ServiceHost.Core
{
    public interface IBatch
    {
        /// <summary>
        /// The update of the asset with this Oid; Oid.Null starts a new asset.
        /// </summary>
        IBatchUpdate Update(IAssetType assettype, Oid oid);
    }

    public interface IBatchUpdate
    {
        /// <summary>
        /// The asset's Oid at the moment the batch saved it; null before it runs.
        /// </summary>
        Oid AssetOid { get; }

        /// <summary>
        /// Stands for the asset as a value of other updates in the batch, before it has an Oid.
        /// </summary>
        object OID { get; }

        void SetValue(IAttributeDefinition definition, object value);

        /// <summary>
        /// Removes and adds values of a multi-valued attribute; replace drops the others first.
        /// </summary>
        void SetValues(IAttributeDefinition definition, bool replace, IList removed, IList added);
    }

    internal class AssetSaveBatch : IBatch
    {
        private readonly string _comment;
        private readonly List<AssetUpdate> _updates = new List<AssetUpdate>();

        public AssetSaveBatch(string comment)
        {
            _comment = comment;
        }

        public IBatchUpdate Update(IAssetType assettype, Oid oid)
        {
            var update = oid.IsNull ? null : _updates.FirstOrDefault(existing => existing.Oid == oid.Momentless);
            if (update == null)
                _updates.Add(update = new AssetUpdate((AssetType)assettype, oid.Momentless));
            return update;
        }

        /// <summary>
        /// Every asset gets a new version at the batch's moment; nothing is kept when a value is
        /// refused. With a relational store the audit and each asset's audit row are recorded
        /// there, and the store's audit id is the moment.
        /// </summary>
        public void Execute(AssetStore store, Oid changedBy, IDataStore dataStore)
        {
            if (_updates.Count == 0)
                return;
            foreach (var update in _updates)
            {
                update.Record = update.Oid.IsNull ? null : store.Find(update.Oid) ?? throw new DataException("No asset " + update.Oid.Token);
                update.Values = update.Record?.Current == null ? new Dictionary<string, object>() : Copy(update.Record.Current.Values);
            }
            foreach (var update in _updates)
                update.Apply(store, _updates);
            foreach (var update in _updates.Where(update => update.Record == null))
                update.Record = store.Create(update.AssetType);
            var now = DateTime.UtcNow;
            var audit = store.BeginAudit(changedBy, _comment, now, dataStore == null ? (int?)null : RecordAudit(dataStore, changedBy, now));
            foreach (var update in _updates)
                update.Commit(audit.ID, _updates);
        }

        private int RecordAudit(IDataStore dataStore, Oid changedBy, DateTime now)
        {
            var batch = new Batch();
            var id = batch.OutputParameter("AuditID", System.Data.DbType.Int32);
            var audit = new InsertStatement("Audit", id);
            audit.Insert("ChangeDateUTC", Expression.Literal(now, System.Data.DbType.DateTime));
            audit.Insert("ChangedByID", changedBy.IsNull ? Expression.Null() : Expression.Literal(changedBy.Key, System.Data.DbType.Int32));
            batch.Statements.Add(audit);
            foreach (var update in _updates)
            {
                var row = new InsertStatement("AssetAudit");
                row.Insert("ID", Expression.Literal(update.Record.Key, System.Data.DbType.Int32));
                row.Insert("AssetType", Expression.Literal(update.Record.AssetType.Token, System.Data.DbType.String));
                row.Insert("AuditID", id);
                batch.Statements.Add(row);
            }
            dataStore.Execute(batch);
            return Convert.ToInt32(id.Value);
        }

        private static Dictionary<string, object> Copy(Dictionary<string, object> values)
        {
            return values.ToDictionary(entry => entry.Key, entry => entry.Value is IList list ? new ArrayList(list) : entry.Value);
        }

        private class AssetUpdate : IBatchUpdate
        {
            private readonly List<KeyValuePair<AttributeDefinition, object>> _sets = new List<KeyValuePair<AttributeDefinition, object>>();
            private readonly List<(AttributeDefinition definition, bool replace, IList removed, IList added)> _lists = new List<(AttributeDefinition, bool, IList, IList)>();

            public AssetUpdate(AssetType assettype, Oid oid)
            {
                AssetType = assettype;
                Oid = oid;
            }

            public AssetType AssetType { get; }
            public Oid Oid { get; }
            public AssetRecord Record { get; set; }
            public Dictionary<string, object> Values { get; set; }
            public Oid AssetOid { get; private set; }

            public object OID => Oid.IsNull ? (object)this : Oid;

            public void SetValue(IAttributeDefinition definition, object value)
            {
                _sets.Add(new KeyValuePair<AttributeDefinition, object>(Writable(definition), value));
            }

            public void SetValues(IAttributeDefinition definition, bool replace, IList removed, IList added)
            {
                _lists.Add((Writable(definition), replace, removed, added));
            }

            private AttributeDefinition Writable(IAttributeDefinition definition)
            {
                var writable = (AttributeDefinition)definition;
                if (!writable.IsStored || writable.IsReadOnly)
                    throw new DataException("Attribute is read-only: " + definition.Token);
                if (!AssetType.Is(writable.AssetType))
                    throw new MetaException("Attribute does not belong to " + AssetType.Token, definition.Token);
                return writable;
            }

            /// <summary>
            /// Checks and stores the values; placeholders of new assets stay until Commit.
            /// </summary>
            public void Apply(AssetStore store, List<AssetUpdate> batch)
            {
                foreach (var set in _sets)
                    Values[set.Key.StorageKey] = Resolve(store, set.Key, set.Value, batch);
                foreach (var (definition, replace, removed, added) in _lists)
                {
                    var list = replace || !Values.TryGetValue(definition.StorageKey, out var current) ? new ArrayList() : (ArrayList)current;
                    foreach (var value in removed)
                        list.Remove(Resolve(store, definition, value, batch));
                    foreach (var value in added)
                    {
                        var resolved = Resolve(store, definition, value, batch);
                        if (!list.Contains(resolved))
                            list.Add(resolved);
                    }
                    Values[definition.StorageKey] = list;
                }
            }

            public void Commit(int moment, List<AssetUpdate> batch)
            {
                foreach (var key in Values.Keys.ToList())
                {
                    if (Values[key] is AssetUpdate placeholder)
                        Values[key] = new Oid(placeholder.AssetType, placeholder.Record.Key);
                    else if (Values[key] is ArrayList list)
                        Values[key] = new ArrayList(list.Cast<object>().Select(value => value is AssetUpdate other ? new Oid(other.AssetType, other.Record.Key) : value).ToList());
                }
                Record.Versions.Add(new AssetVersion(moment, Values));
                AssetOid = new Oid(Record.AssetType, Record.Key, moment);
            }

            /// <summary>
            /// A relation takes an existing asset of the related type, given by Oid, by name
            /// (Moniker) or as another asset of the batch.
            /// </summary>
            private static object Resolve(AssetStore store, AttributeDefinition definition, object value, List<AssetUpdate> batch)
            {
                if (value is AssetUpdate other)
                {
                    if (!batch.Contains(other) || !other.AssetType.Is(definition.RelatedAssetType))
                        throw new DataException("Cannot relate " + other.AssetType.Token + " through " + definition.Token);
                    return other;
                }
                value = definition.Coerce(value);
                if (definition.AttributeType != AttributeType.Relation)
                    return value;
                if (value is Moniker moniker)
                {
                    var name = moniker.AssetType.GetAttributeDefinition("Name");
                    var named = store.Records.FirstOrDefault(record => record.AssetType.Is(moniker.AssetType)
                        && Equals(new AssetView(store, record, record.Current, null).Read(name), moniker.Name));
                    return named == null ? throw new DataException("No " + moniker.AssetType.Token + " named " + moniker.Name) : new Oid(named.AssetType, named.Key);
                }
                var oid = ((Oid)value).Momentless;
                if (oid.IsNull)
                    return oid;
                if (!oid.AssetType.Is(definition.RelatedAssetType) || store.Find(oid) == null)
                    throw new DataException("Cannot relate " + oid.Token + " through " + definition.Token);
                return oid;
            }
        }
    }
}
