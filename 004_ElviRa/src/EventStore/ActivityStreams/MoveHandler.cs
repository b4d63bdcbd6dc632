/*
 * Turns each reassignment of an asset's Parent, Super or Scope into a move or removal activity.
 * Handle finds the first qualifying change and lets HandleOne build the activity. HandleOne routes
 * it to every related stream and deletes the change from the event. Handle then calls itself again
 * until no qualifying change is left. Because the changes are removed, later handlers in the chain
 * no longer see them.
 */
using System.Linq;
using ElviRa.EventStore.MetaStream;

namespace ElviRa.EventStore.ActivityStreams
{
    class MoveHandler : BaseHandler
    {
        /// <summary>
        /// Returns the first Parent, Super or Scope change that has an old value and is not a
        /// moment-only change, or null when there is none.
        /// </summary>
        private static MetaChange FindMove(MetaEvent ev)
        {
            var members = new[] { "Parent", "Super", "Scope" };

            foreach (var metaChange in ev.Body.Changes)
            {
                if (members.Contains(metaChange.Name) && metaChange.OldValue != null && !metaChange.MomentChange)
                {
                    return metaChange;
                }
            }
            return null;
        }

        private static void HandleOne(MetaEvent ev, int moment, MetaChange moveChange, StreamBatch batch)
        {
            var ar = CreateBaseActivity(ev);
            
            // Either side may resolve to null; the branches below choose Moved with both ends,
            // Moved with only a destination, or Removed with only a source.
            var toActivityObject = GetActivityObject(moveChange.NewValue);
            var fromActivityObject = GetActivityObject(moveChange.OldValue);
            if (toActivityObject != null)
            {
                var targetTo = new Parent { Name = toActivityObject.displayName, Verb = "To", Value = toActivityObject, Summary = "" };
                ar.Body.target.Add(targetTo);
            }

            if (fromActivityObject != null)
            {
                var targetFrom = new Parent { Name = fromActivityObject.displayName, Verb = "From", Value = fromActivityObject, Summary = "" };
                ar.Body.target.Add(targetFrom);
            }

            if (fromActivityObject != null && toActivityObject != null)
            {
                ar.Body.verb = Verb.Moved;
                // Argument 3 is the text before the first colon of the old value, used as the
                // container type name for both ends.
                ar.Body.summary = string.Format("{0} moved {1} '{2}' from {3} '{4}' to {3} '{5}'." , 
                    ar.Body.actor.displayName, ev.Body.AssetType, ar.Body.@object.displayName, 
                    moveChange.OldValue.Split(':')[0], moveChange.OldDisplayValue , moveChange.NewDisplayValue);

                batch.AddToStream(fromActivityObject.id, ar);
                batch.AddToStream(toActivityObject.id, ar);
            }
            else if (fromActivityObject == null && toActivityObject != null)
            {
                ar.Body.verb = Verb.Moved;
                ar.Body.summary = string.Format("{0} moved {1} '{2}' to {3} '{4}'.", 
                    ar.Body.actor.displayName, ev.Body.AssetType, ar.Body.@object.displayName, moveChange.NewValue.Split(':')[0], moveChange.NewDisplayValue);

                batch.AddToStream(toActivityObject.id, ar);
            }
            else if (fromActivityObject != null)
            {
                ar.Body.verb = Verb.Removed;
                ar.Body.summary = string.Format("{0} removed {1} '{2}' from {3} '{4}'.", 
                    ar.Body.actor.displayName, ev.Body.AssetType, ar.Body.@object.displayName, moveChange.OldValue.Split(':')[0], moveChange.OldDisplayValue);

                batch.AddToStream(fromActivityObject.id, ar);
            }
            
            batch.AddToStream(ev.Body.Asset, ar); // asset changes
            // The performer's stream also gets the activity unless the performer is the asset
            // itself, compared with moments dropped.
            if (MomentlessOid(ev.Body.Asset) != MomentlessOid(ev.Body.Member))
            {
                batch.AddToStream(ev.Body.Member, ar); // performer
            }
            
            StreamForAllRooms(ev.Body.Asset, moment, ar, batch);
            StreamForAllRelations(ev.Body.Asset, moment, ar, batch);

            // Removing the change is what ends the recursion in Handle.
            ev.Body.Changes.Remove(moveChange);

            // A Scope move also drops the first SecurityScope change, so later handlers do not
            // report it separately.
            if (moveChange.Name == "Scope")
            {
                ev.Body.Changes.Remove(ev.Body.Changes.FirstOrDefault(x => x.Name == "SecurityScope"));
            }
        }

        public static void Handle(MetaEvent ev, int moment, StreamBatch batch)
        {
            var moveChange = FindMove(ev);
           
            if (moveChange == null)
            {
                return;
            }
            
            HandleOne(ev, moment, moveChange, batch);
            // Recurses so that each of several moves in one event gets its own activity.
            Handle(ev, moment, batch);
        }
    }
}
