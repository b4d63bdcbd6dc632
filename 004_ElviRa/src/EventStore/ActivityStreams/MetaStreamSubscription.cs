/*
 * Catch-up subscription that reads meta-stream events in pages of up to 50 after a given stream
 * revision and hands each one to the activity adapter, logging its processing latency.
 */
using System;
using System.Collections.Generic;
using ElviRa.EventStore.MetaStream;
using ElviRa.EventTracing;

namespace ElviRa.EventStore.ActivityStreams {
	public class MetaStreamSubscription : ISyncCatchupSubscription<MetaEvent, MetaStreamSubscription.Milepost> {
		private const int MaxCount = 50;
		private readonly ActivityAdapter _activityAdapter;
		private readonly MetaStreamService _metaStreamService;
		private readonly MetaStreamSubscriptionEventSource _log;
		public string Name {
			get { return "MetaStreamSubscription"; }
		}
		/// <summary>
		/// Progress marker holding an event's stream revision, as set by GetNewMilepost; pending
		/// reads start after it.
		/// </summary>
		public class Milepost {
			public int MaxSequence { get; set; }
		}

		public MetaStreamSubscription(ActivityAdapter activityAdapter, MetaStreamService metaStreamService, MetaStreamSubscriptionEventSource eventSource) {
			_activityAdapter = activityAdapter;
			_metaStreamService = metaStreamService;
			_log = eventSource;
		}

		public Milepost GetInitialMilepost() {
			return null;
		}

		public Milepost GetNewMilepost(MetaEvent ev) {
			return new Milepost {MaxSequence = ev.StreamRevision};
		}

		public void ProcessEvent(MetaEvent ev) {
			// Latency runs from the event's timestamp to the current UTC time; an event stamped 90
			// seconds ago logs 1.5.
			double latencyInMinutes = (DateTime.UtcNow - ev.Body.Timestamp).TotalMinutes;
			_log.EventProcessed(latencyInMinutes);
			_activityAdapter.HandleEvent(ev);
		}

		public IEnumerable<MetaEvent> GetPendingEvents(Milepost mileposts) {
			return GetPendingEvents(mileposts.MaxSequence);
		}

		private IEnumerable<MetaEvent> GetPendingEvents(int startSeq) {
			return _metaStreamService.GetEventsAfter(startSeq, MaxCount);
		}
	}
}
