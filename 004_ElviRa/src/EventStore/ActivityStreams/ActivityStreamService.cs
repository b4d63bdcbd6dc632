/*
 * Stores activities in named streams and reads them back. Saving writes each activity once to the
 * Activity table, under an id derived from its contents, and writes one ActivityStream row per
 * stream that points at it. Both kinds of insert skip rows that already exist, so repeated saves
 * add nothing. Reads page through one stream from an anchor date or anchor activity, keep only
 * activities the member's effective ACL rights allow, and deserialize the stored JSON bodies,
 * newest first.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Newtonsoft.Json;
using ElviRa.Data;
using ElviRa.Meta;
using ElviRa.Relational;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;


namespace ElviRa.EventStore.ActivityStreams {
	public class ActivityStreamService : IActivityStreamService {

		/// <summary>
		/// Namespace passed to StableGuid.Create in BuildActivityId, so every activity id is
		/// derived from this value together with the activity's fields.
		/// </summary>
		private static readonly Guid ActivityNamespace = new Guid("0b43f11b-38c0-4b14-b01c-ccbc57bac396");

		private readonly IDataStore _dataStore;
		private readonly IMetaModel _metaModel;

		/// <summary>
		/// TypeNameHandling.Auto makes Json.NET write type names where a value's runtime type
		/// differs from its declared type, so polymorphic body members come back as the same types;
		/// saving and reading must use the same settings.
		/// </summary>
		private static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto };

		public ActivityStreamService(
			IDataStore dataStore,
			IMetaModel metaModel
			)
		{
			_dataStore = dataStore;
			_metaModel = metaModel;
		}

		/// <summary>
		/// Get activities up to maximum number in rows.
		/// Will NOT return ANY activities on or later than anchor event.
		/// </summary>
		/// <param name="streamName"></param>
		/// <param name="anchorDate">anchor date as UTC</param>
		/// <param name="direction"></param>
		/// <param name="maxCount"></param>
		/// <param name="memberOid"></param>
		public IEnumerable<Activity> GetActivities(string streamName, DateTime anchorDate, DirectionFilter direction, int maxCount, ICollection<Verb> verbs, Oid memberOid) {
			// A null stream id selects the date-only filter, so activities dated exactly at
			// anchorDate are excluded in both directions.
			return GetActivities(streamName, null, anchorDate, direction, maxCount, verbs, memberOid);
		}

		/// <summary>
		/// Get activities up to maximum number in rows.
		/// Will NOT return ANY activities on or later than anchor event.
		/// </summary>
		/// <param name="streamName"></param>
		/// <param name="activityId"></param>
		/// <param name="direction"></param>
		/// <param name="maxCount"></param>
		/// <param name="memberOid"></param>
		public IEnumerable<Activity> GetActivities(string streamName, Guid activityId, DirectionFilter direction, int maxCount, ICollection<Verb> verbs, Oid memberOid) {
			// First round trip: finds the anchor activity's stream row and reads its id and date
			// into output parameters.
			var batch = new Batch();
			var activityStreamId = batch.OutputParameter(@"ActivityStreamId", DbType.Int32);
			var dateOccurred = batch.OutputParameter("DateOccurred", DbType.DateTime);

			var findAnchor = new SimpleSelectStatement();
			var anchorActivityStream = findAnchor.From("ActivityStream");
			findAnchor.Assign(activityStreamId, anchorActivityStream["ActivityStreamId"]);
			findAnchor.Assign(dateOccurred, anchorActivityStream["DateOccurred"]);
			findAnchor.WhereEqual(anchorActivityStream["ActivityId"], activityId);
			findAnchor.WhereEqual(anchorActivityStream["StreamName"], Expression.Ansi(streamName));

			batch.Statements.Add(findAnchor);
			_dataStore.Execute(batch);

			// The date read from the database is passed through AsUtc because the private overload
			// requires a UTC anchor.
			return GetActivities(streamName, (int)activityStreamId.Value, ((DateTime)dateOccurred.Value).AsUtc(), direction, maxCount, verbs, memberOid);
		}

		/// <summary>
		/// Shared query: at most maxCount stream rows on the far side of the anchor, filtered by
		/// verb and ACL, returned newest first whichever direction is asked for.
		/// </summary>
		private IEnumerable<Activity> GetActivities(string streamName, int? activityStreamId, DateTime anchorDate, DirectionFilter direction, int maxCount, ICollection<Verb> verbs, Oid memberOid) {
			anchorDate.MustBeUtc();

			var select = new PagedSelectStatement { PageSize = maxCount };
			var activityStream = select.From("ActivityStream");
			var activity = activityStream.Join("Activity");
			activity.OnFieldsEqual("ActivityId", "ActivityId");

			// Left join, so an activity with no ACL row for this member still reaches the rights
			// check, with a rights mask of zero.
			var effectiveAcl = activity.LeftJoin("EffectiveACL");
			effectiveAcl.OnFieldsEqual("ScopeID", "SecurityScopeId");
			effectiveAcl.OnFieldEqual("MemberID", (int)memberOid.Key);
			var bodyColumn = select.Select(activity["Body"]);

			select.WhereEqual(activityStream["StreamName"], Expression.Ansi(streamName));
			if(activityStreamId != null) {
				if(direction == DirectionFilter.Back) {
					select.Where(activityStream["DateOccurred"] <= anchorDate);
					// Keyset paging with ActivityStreamId as the tie-breaker for equal dates. With
					// an anchor at 10:00 and id 50, a row at 10:00 with id 49 is kept, one with id
					// 51 is dropped, and the anchor itself is dropped.
					select.Where(Predicate.Or(activityStream["DateOccurred"] < anchorDate, activityStream["ActivityStreamId"] < activityStreamId.Value));
				}
				else {
					select.Where(activityStream["DateOccurred"] >= anchorDate);
					select.Where(Predicate.Or(activityStream["DateOccurred"] > anchorDate, activityStream["ActivityStreamId"] > activityStreamId.Value));
				}
			}
			else {
				// With no anchor id, ties at the anchor date cannot be broken, so rows on that
				// date are left out entirely.
				if(direction == DirectionFilter.Back)
					select.Where(activityStream["DateOccurred"] < anchorDate);
				else
					select.Where(activityStream["DateOccurred"] > anchorDate);
			}

			// An empty verb collection means no verb filter.
			if(verbs.Any()) {
				select.Where(Predicate.In(activity["Verb"], Expression.List(verbs.Select(x => x.ToString()))));
			}

			// The activity's SecurityMask is checked against the member's RightsMask with
			// AllBitsSet, with a missing ACL row counted as zero rights.
			select.Where(Predicate.AllBitsSet(effectiveAcl["RightsMask"].IfNullThen(Expression.Zero()), activity["SecurityMask"]));
			// The order has to match the keyset predicates so that a page holds the maxCount rows
			// nearest the anchor.
			if(direction == DirectionFilter.Back) {
				select.OrderBy(activityStream["DateOccurred"], Sort.Descending);
				select.OrderBy(activityStream["ActivityStreamId"], Sort.Descending);
			}
			else {
				select.OrderBy(activityStream["DateOccurred"], Sort.Ascending);
				select.OrderBy(activityStream["ActivityStreamId"], Sort.Ascending);
			}

			_dataStore.Execute(new Batch { Statements = { select } });
			var bodyDataColumn = select.Result.Columns[bodyColumn.Index];

			var result = new List<Activity>();

			if(direction == DirectionFilter.Back) {
				foreach(DataRow row in select.Result.Rows) {
					var ev = new Activity();
					ev.SetBody(JsonConvert.DeserializeObject<ActivityBody>(row[bodyDataColumn].ToString(), JsonSettings));
					result.Add(ev);
				}
			}
			else {
				// Forward rows arrive oldest first and are reversed here. For example, with
				// maxCount 2 and rows at 10:05, 10:10 and 10:20 after the anchor, the query
				// returns 10:05 and 10:10, and the result is 10:10 then 10:05.
				for(var i = select.Result.Rows.Count - 1; i >= 0; i--) {
					var ev = new Activity();
					ev.SetBody(JsonConvert.DeserializeObject<ActivityBody>(select.Result.Rows[i][bodyDataColumn].ToString(), JsonSettings));
					result.Add(ev);
				}
			}

			return result;
		}

		/// <summary>
		/// The id depends only on the SourceGUID header, time, verb, object id and target names.
		/// Re-saving an activity with the same values therefore gives the same id and hits the
		/// existing rows.
		/// </summary>
		private Guid BuildActivityId(Activity ev) {
			var id = ev.GetHeader("SourceGUID");
			var time = ev.Body.time;
			var verb = ev.Body.verb;
			var body = ev.Body.@object.id;
			var updates = ev.Body.target.Select(x => x.Name);

			//id,date,verb,model.id,updates

			var input = string.Format("{0} {1} {2} {3} {4}",
					id, time, verb, body, updates.Join(":"));

			return StableGuid.Create(ActivityNamespace, input);
		}

		public void SaveActivities(string streamName, ICollection<Activity> evs) {

			var streams = new Dictionary<string, ICollection<Activity>>();
			streams.Add(streamName, evs);
			SaveActivities(streams);
		}

		public void SaveActivity(string streamName, Activity ev) {

			ICollection<Activity> list = new Collection<Activity>();
			list.Add(ev);

			Dictionary<string, ICollection<Activity>> stream = new Dictionary<string, ICollection<Activity>>();
			stream.Add(streamName, list);

			SaveActivities(stream);
		}

		public void SaveActivities(Dictionary<string, ICollection<Activity>> streams) {

			// Nothing is executed when streams has no items.
			if(!streams.HasItems()) return;

			var injectActivity = new Batch();
			var injectActivityStream = new Batch();
			// Ids already queued for an Activity insert in this call, so an activity shared by
			// several streams gets one Activity insert but one stream row per stream.
			var activities = new List<Guid>();

			foreach(var streamName in streams.Keys) {
				foreach(var activity in streams[streamName].Distinct()) {
					var id = BuildActivityId(activity);
					// Writes the derived id back onto the caller's activity body before it is
					// serialized.
					activity.Body.id = id;

					if(!activities.Contains(id)) {
						object project;
						// The Project header's Oid key becomes the activity's SecurityScopeId,
						// which the read query joins to EffectiveACL.
						Oid oidProj = Oid.FromToken(activity.GetHeader("Project"), _metaModel);
						project = oidProj.Key;

						injectActivity.Statements.Add(ActivityInsertStatement(id, project, activity.GetHeader("SecurityMask"), activity.Body.verb.ToString(), JsonConvert.SerializeObject(activity.Body, JsonSettings)));
						activities.Add(id);
					}

					injectActivityStream.Statements.Add(ActivityStreamInsertStatement(streamName, id, activity.Body.time));
				}
			}

			// Activity rows are written before the stream rows that refer to them by ActivityId.
			_dataStore.Execute(injectActivity);
			_dataStore.Execute(injectActivityStream);
		}

		public int GetActivityCount(string streamName) {
			var findActivityCount = new SimpleSelectStatement();
			var activityStream = findActivityCount.From("ActivityStream");
			var activityCount = findActivityCount.Select(Expression.Count());
			findActivityCount.WhereEqual(activityStream["StreamName"], Expression.Ansi(streamName));

			_dataStore.Execute(new Batch { Statements = { findActivityCount } });
			var activityDataColumn = findActivityCount.Result.Columns[activityCount.Index];

			// COUNT returns one row; the value is read from the first row.
			var count = (int)findActivityCount.Result.Rows[0][activityDataColumn];
			return count;
		}

		public bool HasActivity(string streamName) {
			return GetActivityCount(streamName) > 0;
		}

		private static Statement ActivityInsertStatement(Guid activityId, object securityScopeId, string securityMask, string verb, string body) {
			var insert = new InsertStatement("Activity");
			insert.Insert("ActivityId", activityId);
			insert.Insert("Verb", verb);
			insert.Insert("SecurityScopeId", Expression.Infer(securityScopeId));
			insert.Insert("SecurityMask", securityMask);
			insert.Insert("Body", body);

			var ifStatement = new SimpleSelectStatement("Activity");
			ifStatement.WhereEqual(ifStatement["ActivityId"], activityId);

			// Insert only when no Activity row has this id, which makes repeated saves of the same
			// activity no-ops.
			var doPredicate = new IfStatement(Predicate.NotExists(ifStatement)).Then(insert);


			return doPredicate;
		}
		private static Statement ActivityStreamInsertStatement(string streamName, Guid activityId, DateTime dateOccurred) {
			var insert = new InsertStatement("ActivityStream");
			insert.Insert("StreamName", Expression.Ansi(streamName));
			insert.Insert("ActivityId", activityId);
			insert.Insert("DateOccurred", dateOccurred);

			var ifStatement = new SimpleSelectStatement("ActivityStream");
			ifStatement.WhereEqual(ifStatement["ActivityId"], activityId);
			ifStatement.WhereEqual(ifStatement["StreamName"], Expression.Ansi(streamName));

			// The existence check covers both stream name and activity id, so one activity can sit
			// in many streams, once in each.
			var doPredicate = new IfStatement(Predicate.NotExists(ifStatement)).Then(insert);

			return doPredicate;
		}
	}

}
