/*
 * Turns block and unblock changes on an Issue event into one activity each and routes it to the
 * issue, the actor, the affected workitem, and that workitem's related assets and rooms.
 */
using System.Linq;
using ElviRa.EventStore.MetaStream;
using ElviRa.Retrieval;

namespace ElviRa.EventStore.ActivityStreams {
	internal class BlockingHandler : BaseHandler {
		public static void Handle(MetaEvent ev, int moment, StreamBatch batch) {
			if(ev.Body.AssetType != "Issue") {
				return;
			}
			// A copy is iterated so that each handled change can be removed from the event's own
			// list, leaving it out of anything that reads ev.Body.Changes afterwards.
			var blockChanges = ev.Body.Changes.Where(x => x.Name == "BlockedPrimaryWorkitems" || x.Name == "BlockedEpics").ToList();
			foreach(var change in blockChanges) {
				if(change.MomentChange) {
					continue;
				}
				var activity = CreateBaseActivity(ev);
				if(change.Change == ChangeVerb.Added) {
					activity.Body.verb = Verb.Blocked;
				} else if(change.Change == ChangeVerb.Removed) {
					activity.Body.verb = Verb.UnBlocked;
				}

				// NewValue is treated as the token of the blocked item for both added and removed
				// changes.
				var workitemOid = Oid.FromToken(change.NewValue, MetaModel);
				activity.Body.summary = string.Format("{0} {1} {2} '{3}' as a blocking issue against {4} '{5}'", activity.Body.actor.displayName, change.Change, ev.Body.AssetType, activity.Body.@object.displayName, workitemOid.AssetType, change.NewDisplayValue);
				var newValue = GetActivityObject(workitemOid);
				activity.Body.target.Add(new Parent {
					Name = newValue.displayName,
					Verb = change.Change.ToString(),
					Value = newValue
				});
				batch.AddToStream(ev.Body.Asset, activity);
				batch.AddToStream(ev.Body.Member, activity);
				batch.AddToStream(change.NewValue, activity);
				StreamForAllRelations(change.NewValue, moment, activity, batch);
				StreamForAllRooms(change.NewValue, moment, activity, batch);
				ev.Body.Changes.Remove(change);
			}
		}
	}

}
