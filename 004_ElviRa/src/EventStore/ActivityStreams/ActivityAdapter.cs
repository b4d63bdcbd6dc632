/*
 * Turns stored meta events into activity stream entries. A table built in the constructor, keyed
 * by event type and then asset type, decides which events are processed. A pair not yet in the
 * table is recorded as unhandled the first time it is seen. For a handled event, end-date display
 * values are rewritten first, then a fixed chain of handlers adds activities to one StreamBatch.
 * Subscription notifications are then fanned out from whatever the handlers added, and the batch
 * is committed once at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.EventStore.MetaStream;
using ElviRa.Meta;
using ElviRa.Retrieval;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.ActivityStreams
{
    public class ActivityAdapter
    {
        private readonly IMetaModel _metaModel;
        private readonly IActivityStreamService _activityService;
        private readonly Notifcations _notifications;
        /// <summary>
        /// Maps event type, then asset type, to whether events of that pair are processed; it grows
        /// at run time as new pairs are met.
        /// </summary>
        private readonly IDictionary<string, IDictionary<string, bool>> CanHandleEventAndAssetType = new Dictionary<string, IDictionary<string, bool>>();

        public ActivityAdapter(IMetaModel metaModel, IActivityStreamService activityService)
        {
            _metaModel = metaModel;
            _activityService = activityService;
            _notifications = new Notifcations(metaModel);

            CanHandleEventAndAssetType["Changed"] = new Dictionary<string, bool>();
            // Every concrete type derived from BaseAsset starts enabled for Changed; the
            // assignments that follow override specific tokens, so they must stay after this loop.
            foreach (var assetType in _metaModel.GetAssetType("BaseAsset").ConcreteAssetTypes.Select(x => x.Token))
            {
                CanHandleEventAndAssetType["Changed"][assetType] = true;
            }
            CanHandleEventAndAssetType["Changed"]["Message"] = false;
            CanHandleEventAndAssetType["Changed"]["MessageReceipt"] = false;
            CanHandleEventAndAssetType["Changed"]["Access"] = false;
            CanHandleEventAndAssetType["Changed"]["Room"] = false;
            CanHandleEventAndAssetType["Changed"]["Attachment"] = true;
            CanHandleEventAndAssetType["Changed"]["Link"] = true;
            CanHandleEventAndAssetType["Changed"]["Concept"] = true;
        }

        public void HandleEvent(MetaEvent ev)
        {
            try
            {
                // A pair missing from either level of the table throws here and lands in the catch
                // below.
                if (CanHandleEventAndAssetType[ev.Body.EventType][ev.Body.AssetType])
                {
                    var batch = new StreamBatch(_metaModel, _activityService);

                    Adjust(ev);

                    // The moment is taken from the asset token and passed to every handler.
                    var moment = (int)Oid.FromToken(ev.Body.Asset, _metaModel).Moment;

                    // Handlers share the event and the batch; MoveHandler removes the changes it
                    // consumes from the event, so handlers after it do not see them.
                    AssetStateHandler.Handle(ev, moment, batch);

                    MoveHandler.Handle(ev, moment, batch);

                    BlockingHandler.Handle(ev, moment, batch);

                    CreateOrUpdateHandler.Handle(ev, moment, batch);

                    TopicPinningHandler.Handle(ev, moment, batch);

                    RoomPinningHandler.Handle(ev, moment, batch);

                    // Runs after all handlers because it reads the activities they placed in the
                    // batch.
                    _notifications.Handle(batch);

                    batch.Commit();
                }
            }
            catch(KeyNotFoundException)
            {
                // Records the unseen pair as false, creating the event-type level if needed, so
                // later events with the same pair are skipped by the check above instead of
                // throwing.
                IDictionary<string, bool> assetTypes;
                if (!CanHandleEventAndAssetType.TryGetValue(ev.Body.EventType, out assetTypes))
                {
                    CanHandleEventAndAssetType.Add(ev.Body.EventType, assetTypes = new Dictionary<string, bool>());
                }
                assetTypes.Add(ev.Body.AssetType, false);
            }
        }

        private static void Adjust(MetaEvent ev)
        {
            ev.Body.Changes.ForEach(Adjust);
        }

        private static void Adjust(MetaChange metaChange)
        {
            // Only changes named PlannedEnd or EndDate are touched; all others keep their display
            // values.
            if (metaChange.Name == "PlannedEnd" || metaChange.Name == "EndDate")
            {
                AdjustEndDate(metaChange);
            }
        }

        private static void AdjustEndDate(MetaChange metaChange)
        {
            // Each side is reformatted only when it parses to a non-null DB.DateTime; otherwise
            // its existing display value is left as it was.
            var newPlannedEnd = new DB.DateTime(metaChange.NewValue);
            if (!newPlannedEnd.IsNull)
            {
                metaChange.NewDisplayValue = newPlannedEnd.ToString(-1);
            }

            var oldPlannedEnd = new DB.DateTime(metaChange.OldValue);
            if (!oldPlannedEnd.IsNull)
            {
                metaChange.OldDisplayValue = oldPlannedEnd.ToString(-1);
            }
        }
    }
}
