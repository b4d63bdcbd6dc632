/*
 * Collects the activities for one event, grouped by stream name, and saves them in a single call.
 * AddToStream normalizes any name that parses as an object token to its momentless form. It skips
 * an activity whose summary already appears in that stream. Activities lists the distinct
 * activities across all streams, and Commit hands the whole dictionary to the activity service.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Retrieval;

namespace ElviRa.EventStore.ActivityStreams
{    
    public class StreamBatch
    {
        public Dictionary<string, ICollection<Activity>> Streams { get; private set; }
        private readonly INameResolver _resolver;
        private readonly IActivityStreamService _activityService;

        public StreamBatch(INameResolver resolver, IActivityStreamService activityService)
        {
            Streams = new Dictionary<string, ICollection<Activity>>();
            _resolver = resolver;
            _activityService = activityService;
        }

        public IEnumerable<Activity> Activities
        {
            get { return Streams.SelectMany(x => x.Value).Distinct().ToList(); }
        }

        public void AddToStream(string streamName, Activity ev)
        {
            Oid oid;
            // Names that do not parse as tokens are kept exactly as given.
            if(Oid.TryFromToken(streamName, _resolver, out oid))
            {
                streamName = oid.Momentless.Token;
            }

            if (Streams.Keys.Contains(streamName))
            {
                // Duplicates are detected by summary text alone, so two activities with equal
                // summaries are stored only once per stream.
                if (Streams[streamName].All(x => x.Body.summary != ev.Body.summary))
                {
                    Streams[streamName].Add(ev);
                }
            }
            else
            {
                Streams.Add(streamName, new List<Activity>());
                Streams[streamName].Add(ev);
            }
        }

        public void Commit()
        {
            _activityService.SaveActivities(Streams);
        }
    }
}
