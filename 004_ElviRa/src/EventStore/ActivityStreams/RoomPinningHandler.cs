/*
 * Turns a change to a Topic's Rooms relation into a Pinned or Unpinned activity. The topic is the
 * activity object and the room is the target. The activity goes to the topic's stream and to the
 * acting member's stream.
 */
using System.Linq;
using ElviRa.EventStore.MetaStream;

namespace ElviRa.EventStore.ActivityStreams {
    public class RoomPinningHandler : BaseHandler {
        public static void Handle(MetaEvent source, int moment, StreamBatch batch) {
            if (source.Body.AssetType != "Topic")
                return;
            // Events with no Rooms change produce no activity.
            if (source.Body.Changes.All(c => c.Name != "Rooms"))
                return;
            // Only the first Rooms change in the event is turned into an activity.
            var change = source.Body.Changes.First(c => c.Name == "Rooms");

            var activity = CreatePinningActivity(source, change);
            activity.Body.summary = string.Format("{0} {1} {2} '{3}'", activity.Body.actor.displayName, activity.Body.verb, activity.Body.@object.assetType, activity.Body.@object.displayName);

            batch.AddToStream(source.Body.Asset, activity);
            // The member's stream is added unconditionally, with no check against the asset.
            batch.AddToStream(source.Body.Member, activity);
        }

        /// <summary>
        /// Builds on CreateBaseActivity and adds a single target entry describing the room.
        /// </summary>
        protected static Activity CreatePinningActivity(MetaEvent source, MetaChange change) {
            var activity = CreateBaseActivity(source);

            var obj = GetActivityObject(source.Body.Asset);

            // Any change kind other than Added, such as a removal, is reported as Unpinned.
            activity.Body.verb = change.Change == ChangeVerb.Added ? Verb.Pinned : Verb.Unpinned;

            Oid obTargetOid;
            // The room's Oid is parsed from the change's token only to read its asset type for the
            // target.
            Oid.TryFromToken(change.NewValue, MetaModel, out obTargetOid);

            var obTarget = new GenericDTO { assetType = obTargetOid.AssetType.Token, displayName = change.NewDisplayValue, id = change.NewValue };

            // Should be Team Room as target here
            activity.Body.target.Add(new Change() {
                Name = obj.displayName,
                NewValue = obTarget,
                OldValue = null,
                Verb = activity.Body.verb.ToString(),
                Summary = activity.Body.verb == Verb.Pinned ? string.Format("{0} to '{1}'", activity.Body.verb, change.NewDisplayValue) : string.Format("{0} from '{1}'", activity.Body.verb, change.NewDisplayValue),
            });
            return activity;
        }
    }
}
