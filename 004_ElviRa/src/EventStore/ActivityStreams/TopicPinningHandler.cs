/*
 * Turns a change to a Concept's Topics relation into a Pinned or Unpinned activity. Here the topic
 * named in the change is the activity object and the concept is the target, the reverse of the
 * room handler. The activity goes to the topic's stream, keyed by the change's token, and to the
 * acting member's stream.
 */
using System.Linq;
using ElviRa.EventStore.MetaStream;
using System.Collections.Generic;

namespace ElviRa.EventStore.ActivityStreams {
    public class TopicPinningHandler : BaseHandler {
        public static void Handle(MetaEvent source, int moment, StreamBatch batch) {
            if(source.Body.AssetType != "Concept")
                return;

            if(source.Body.Changes.Any(c => c.Name == "Topics")) {
                // Only the first Topics change in the event is turned into an activity.
                var change = source.Body.Changes.First(c => c.Name == "Topics");

                var activity = CreatePinningActivity(source, change);
                activity.Body.summary = string.Format("{0} {1} {2} '{3}'", activity.Body.actor.displayName, activity.Body.verb, activity.Body.@object.assetType, activity.Body.@object.displayName);

                batch.AddToStream(change.NewValue, activity);
                batch.AddToStream(source.Body.Member, activity);
            }
        }

        /// <summary>
        /// Builds the activity body directly instead of starting from CreateBaseActivity, because
        /// the object must be the topic from the change rather than the event's asset.
        /// </summary>
        protected static Activity CreatePinningActivity(MetaEvent source, MetaChange change) {
            var activity = new Activity();
            var body = new ActivityBody();

            body.actor = GetActor(source.Body.Member);
            body.time = source.Body.Timestamp;
            // Provider records the source stream and the source event's GUID header.
            body.provider = new Dictionary<string, string> { { "Stream", source.GetHeader("SourceStream") }, { "GUID", source.GetHeader("GUID") } };

            Oid target;
            Oid.TryFromToken(change.NewValue, MetaModel, out target);
            body.@object = new GenericDTO { assetType = target.AssetType.Token, displayName = change.NewDisplayValue, id = change.NewValue };

            activity.AddHeader("Version", 1);
            // SourceGUID is read when the activity is saved and becomes part of the input for its
            // derived id.
            activity.AddHeader("SourceGUID", source.GetHeader("GUID"));

            var obj = GetActivityObject(source.Body.Asset);

            // Any change kind other than Added, such as a removal, is reported as Unpinned.
            body.verb = change.Change == ChangeVerb.Added ? Verb.Pinned : Verb.Unpinned;

            body.target.Add(new Change {
                Name = obj.displayName,
                NewValue = obj,
                OldValue = null,
                Verb = body.verb.ToString(),
                Summary = body.verb == Verb.Pinned ? string.Format("{0} to '{1}'", body.verb, obj.displayName) : string.Format("{0} from '{1}'", body.verb, obj.displayName),
            });

            // The body is attached only after it has been filled in.
            activity.Body = body;

            return activity;
        }
    }
}
