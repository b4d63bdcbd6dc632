/*
 * Records member accesses as Access assets, skipping any call that falls within a day of the last
 * recorded access. LogActivity loads the member's newest Access on first use and caches it in
 * _activityRecords for the life of the service, so later calls for that member read only the
 * cache. When an update is due, the Access asset is saved with the user agent and time, and the
 * cached Oid and time are replaced with the saved ones.
 */
using System;
using System.Collections.Generic;
using ElviRa.Data;
using ElviRa.Meta;
using ElviRa.Relational;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa.UnauthenticatedServices {
    public class ActivityLoggingService {

        private readonly IMetaModel _meta;
        private readonly IDataStore _dataStore;
        private readonly IAssetType _member;
        private readonly IAssetType _access;
        private readonly IAttributeDefinition _accessDate;
        private readonly IAttributeDefinition _accesBy;
        private readonly IAttributeDefinition _accessUserAgent;
        private readonly IDictionary<int, ActivityRecord> _activityRecords = new Dictionary<int, ActivityRecord>();

        public ActivityLoggingService(IMetaModel meta, IDataStore dataStore) {
            _meta = meta;
            _dataStore = dataStore;
            _member = _meta.GetAssetType("Member");
            _access = _meta.GetAssetType("Access");
            _accessDate = _access.GetAttributeDefinition("AccessedAt");
            _accesBy = _access.GetAttributeDefinition("By");
            _accessUserAgent = _access.GetAttributeDefinition("UserAgent");
        }

        public void LogActivity(int memberID, string userAgent, DateTime accessedAt) {
            accessedAt.MustBeUtc("accessedAt");
            ActivityRecord activityRecord = GetActivityRecord(memberID);
            if (!activityRecord.IsRecentTo(accessedAt))
                UpdateActivity(memberID, activityRecord, userAgent, accessedAt);
        }

        private ActivityRecord GetActivityRecord(int memberID) {
            ActivityRecord retval;
            if (!_activityRecords.TryGetValue(memberID, out retval)) {
                // With no Access stored, the record starts at Oid.Null and DateTime.MinValue, so
                // the first call always writes.
                retval = RetrieveActivity(memberID) ?? new ActivityRecord();
                _activityRecords.Add(memberID, retval);
            }
            return retval;
        }

        private ActivityRecord RetrieveActivity(int memberID) {
            Asset access = RetrieveAccess(memberID);
            if(access == null)
                return null;

            return new ActivityRecord {
                AccessOid = access.Oid,
                LastLogged = (DateTime)MarkAsUTC.Instance.Transform(access.GetAttributeValue(_accessDate))
            };
        }

        private Asset RetrieveAccess(int memberID) {
            BackdoorServices services = new BackdoorServices(_meta, _dataStore);
            Query2 query = LastAccessQuery(memberID);
            AssetList list = services.Retrieve(query).Assets;
            return list.Count == 0 ? null : list[0];
        }

        private Query2 LastAccessQuery(int memberID) {
            // Newest Access by AccessedAt for this member: one row, descending order.
            Query2 query = new Query2(_access) {
                Paging = new Paging(0, 1),
                OrderBy = new OrderBy(_accessDate, Order.Descending)
            };
            query.Selection.Add(_accessDate);
            query.Filter.Include(_accesBy, memberID);
            return query;
        }

        private void UpdateActivity(int memberID, ActivityRecord activityRecord, string userAgent, DateTime accessedAt) {
            // The cached Oid is passed in, and whatever Oid Save returns is cached for the next
            // update.
            StandardAsset access = new StandardAsset(_access, activityRecord.AccessOid);
            access.SetAttributeValue(_accessUserAgent, userAgent);
            access.SetAttributeValue(_accessDate, accessedAt);
            Oid memberOid = new Oid(_member, memberID);
            // Saved through Services built with the member's Oid, where BackdoorServices, used for
            // the lookup, passes Oid.Null.
            Services service = new Services(_meta, _dataStore, null, memberOid);
            activityRecord.AccessOid = service.Save(access, Services.SaveReason.Login, null);
            activityRecord.LastLogged = accessedAt;
        }

        private class ActivityRecord {
            public Oid AccessOid = Oid.Null;
            public DateTime LastLogged = DateTime.MinValue;

            public bool IsRecentTo(DateTime now) {
                // Strictly under 24 hours: last logged 10:00, a call at 09:59 next day is skipped
                // and one at 10:00 is logged; earlier times give a negative span and are skipped
                // too.
                return (now - LastLogged) < TimeSpan.FromDays(1);
            }
        }
    }
}
