/*
 * Turns recent asset audit records into change events and hands each one to the meta stream.
 * GetPendingEvents reads the AssetAudit and MultiMultiAudit tables, joined to Audit, and builds an
 * EventEntry for each row. ProcessEvent converts an entry with MetaEventHelper and saves it
 * through MetaStreamService. GetNewMilepost records the entry's AuditID and AssetID, and the next
 * query resumes after that pair in ascending order.
 */
namespace ElviRa.EventStore.MetaStream {
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Data;
    using Eventing;
    using Meta;
    using Meta.EventDefinitions;
    using Relational;
    using Utility.Extensions;

    public class AuditSubscription : ISyncCatchupSubscription<EventEntry, AuditSubscription.Milepost> {
        /// <summary>
        /// Number of rows fetched per query when resuming from a milepost.
        /// </summary>
        private const int MaxPage = 10;
        /// <summary>
        /// Only audits whose ChangeDateUTC is later than the current date minus this many days are
        /// read.
        /// </summary>
        private const int ProcessingWindowDays = 7;
        private readonly IDataStore _dataStore;
        private readonly IMetaModel _metaModel;
        private readonly MetaStreamService _metaStreamService;
        private readonly MetaEventHelper _metaHelper;
        private readonly PendingEventsLimit _limit;

        public AuditSubscription(IDataStore dataStore, IMetaModel metaModel, MetaStreamService metaStreamService, MetaEventHelper metaHelper, PendingEventsLimit limit) {
            _metaHelper = metaHelper;
            _dataStore = dataStore;
            _metaModel = metaModel;
            _metaStreamService = metaStreamService;
            _limit = limit;
        }

        public string Name { get { return "AuditSubscription"; } }

        public Milepost GetInitialMilepost() {
            return null;
        }

        /// <summary>
        /// Key and Moment are read back as AssetID and AuditID, matching how the Oid is built from
        /// each row in GetPendingEvents.
        /// </summary>
        public Milepost GetNewMilepost(EventEntry ev) {
            return new Milepost { MaxAsset = (int) ev.AssetOid.Key, MaxAudit = (int) ev.AssetOid.Moment };
        }

        public void ProcessEvent(EventEntry ev) {
            var myMetaEvent = _metaHelper.GenerateMetaEvent(ev);
            _metaStreamService.SaveEvent(myMetaEvent);
        }

        public IEnumerable<EventEntry> GetPendingEvents(Milepost mileposts) {
            return GetPendingEvents(mileposts.MaxAudit, mileposts.MaxAsset);
        }

        /// <summary>
        /// Poor-man's tuple.
        /// </summary>
        public class Milepost {
            /// <summary>
            /// When MaxAudit is null, GetPendingEvents runs its unpaged branch instead of resuming
            /// after a position.
            /// </summary>
            public int? MaxAudit { get; set; }
            public int? MaxAsset { get; set; }
        }

        public enum PendingEventsLimit {
            None,
            Horizon
        }

        private IEnumerable<EventEntry> GetPendingEvents(int? maxAudit, int? maxAsset) {
            var assetaudit = GetAssetAuditFrom("AssetAudit");
            // The union merges both audit tables into one derived source with the columns AssetID,
            // AssetType and AuditID.
            assetaudit.Union = GetAssetAuditFrom("MultiMultiAudit");

            var statement = new PagedSelectStatement();
            var assetAuditSource = statement.From(assetaudit, "AssetAudits");
            var auditSource = assetAuditSource.Join("Audit");
            auditSource.OnFieldsEqual("ID", "AuditID");

            //Filters
            statement.Where(Predicate.NotIn(assetAuditSource["AssetType"], ExcludedAssetTypes));
            statement.Where(auditSource["ChangeDateUTC"] > Expression.DateAdd(DatePart.Day, -ProcessingWindowDays, Expression.CurrentDate()));
            // Rows without ChangedByID are dropped, because the row loop casts that column to int.
            statement.Where(auditSource["ChangedByID"].IsNotNull());

            //horizon checking
            if (_limit == PendingEventsLimit.Horizon) {
                var auditHorizon = Expression.Function("dbo.AuditHorizon", maxAudit);
                var horizonSource = assetAuditSource.Join(auditHorizon, "Horizon");
                horizonSource.On(Predicate.LessOrEqual(assetAuditSource["AuditID"], horizonSource["ID"]));
            }

            statement.Select(assetAuditSource["AssetID"]);
            statement.Select(assetAuditSource["AssetType"]);
            statement.Select(assetAuditSource["AuditID"]);
            statement.Select(auditSource["ChangedByID"]);
            statement.Select(auditSource["ChangeDateUTC"]);

            // Keyset paging over (AuditID, AssetID). For example, milepost AuditID 500 and AssetID
            // 42 yields rows with AuditID 501 and up, or AuditID 500 with AssetID above 42, in
            // ascending order, at most 10 at a time.
            if (maxAudit != null) {
                statement.Where(Predicate.Or(
                    assetAuditSource["AuditID"].IsGreaterThan(maxAudit),
                    Predicate.And(
                        assetAuditSource["AuditID"].EqualTo(maxAudit),
                        assetAuditSource["AssetID"].IsGreaterThan(maxAsset)
                    )
                ));

                statement.OrderBy(assetAuditSource["AuditID"], Sort.Ascending);
                statement.OrderBy(assetAuditSource["AssetID"], Sort.Ascending);
                statement.PageSize = MaxPage;
            } else {
                // With no audit position, the descending order and a page size of 1 return only
                // the newest (AuditID, AssetID) row.
                statement.OrderBy(assetAuditSource["AuditID"], Sort.Descending);
                statement.OrderBy(assetAuditSource["AssetID"], Sort.Descending);
                statement.PageSize = 1;
            }

            var batch = new Batch {Statements = {statement}};
            _dataStore.Execute(batch);

            var events = new List<EventEntry>();
            foreach (DataRow row in statement.Result.Rows) {
                // AssetType text from the row is resolved through the meta model. The asset Oid
                // carries AssetID as its key and AuditID as its moment.
                var assetType = _metaModel.GetAssetType(row["AssetType"].ToString());
                var oid = new Oid(assetType, (int) row["AssetID"], (int) row["AuditID"]);
                var memberType = _metaModel.GetAssetType("Member");
                var member = new Oid(memberType, (int) row["ChangedByID"]);
                var date = ((DateTime) row["ChangeDateUTC"]).AsUtc();
                // Every row becomes a "Changed" event definition for its asset type, attributed to
                // the Member who made the change.
                var ev = new EventEntry(oid, 0, member, new AssetChangedEventDefinition("Changed", assetType), date);
                events.Add(ev);
            }

            return events;
        }

        /// <summary>
        /// ID is aliased to AssetID so that both audit tables expose the same column names for the
        /// union.
        /// </summary>
        private static SimpleSelectStatement GetAssetAuditFrom(string tablename) {
            var search = new SimpleSelectStatement();
            var source = search.From(tablename);
            search.Select(source["ID"], "AssetID");
            search.Select(source["AssetType"]);
            search.Select(source["AuditID"]);
            return search;
        }

        /// <summary>
        /// Rows with these asset types are filtered out of the pending events.
        /// </summary>
        private static readonly ListExpression ExcludedAssetTypes = Expression.List(
            Expression.Literal("Message", DbType.String),
            Expression.Literal("MessageReceipt", DbType.String),
            Expression.Literal("Access", DbType.String)
        );
    }
}
