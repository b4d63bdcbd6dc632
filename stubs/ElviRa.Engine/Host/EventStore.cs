// Stand-in for the host program's event store (not part of this product's code): the event base
// class and the catch-up subscription contract that ElviRa's subscriptions implement, and the
// runner that drives them.
using System.Collections.Generic;
using ElviRa.EventStore;

namespace ElviRa.EventStore
{
    /// <summary>
    /// A subscription that catches up on pending events, remembering how far it got as a milepost.
    /// </summary>
    public interface ISyncCatchupSubscription<TEvent, TMilepost>
    {
        string Name { get; }
        TMilepost GetInitialMilepost();
        TMilepost GetNewMilepost(TEvent ev);
        void ProcessEvent(TEvent ev);
        IEnumerable<TEvent> GetPendingEvents(TMilepost milepost);
    }

    /// <summary>
    /// An event: a body and named headers.
    /// </summary>
    public abstract class EventBase<TBody>
    {
        public TBody Body { get; set; }

        public Dictionary<string, string> Headers { get; set; } = new Dictionary<string, string>();

        public void SetBody(TBody body)
        {
            Body = body;
        }

        public void AddHeader(string name, object value)
        {
            Headers[name] = value?.ToString();
        }

        public string GetHeader(string name)
        {
            return Headers.TryGetValue(name, out var value) ? value : null;
        }
    }
}

namespace ElviRa.ServiceHost.Eventing
{
    /// <summary>
    /// Feeds a subscription its pending events, one page at a time, moving its milepost past each
    /// event it processed. It starts from the milepost the host stored, if any, else from the
    /// subscription's initial one, else from an empty one.
    /// </summary>
    public class CatchupSubscriptionRunner<TEvent, TMilepost> where TMilepost : class, new()
    {
        private readonly ISyncCatchupSubscription<TEvent, TMilepost> _subscription;

        public CatchupSubscriptionRunner(ISyncCatchupSubscription<TEvent, TMilepost> subscription, TMilepost stored = null)
        {
            _subscription = subscription;
            Milepost = stored ?? subscription.GetInitialMilepost() ?? new TMilepost();
        }

        public TMilepost Milepost { get; private set; }

        /// <summary>
        /// Processes one page of pending events and gives how many there were.
        /// </summary>
        public int RunOnce()
        {
            int count = 0;
            foreach (var ev in _subscription.GetPendingEvents(Milepost))
            {
                _subscription.ProcessEvent(ev);
                Milepost = _subscription.GetNewMilepost(ev);
                count++;
            }
            return count;
        }

        /// <summary>
        /// Runs pages until none is pending; gives the number of events processed.
        /// </summary>
        public int CatchUp()
        {
            int total = 0;
            for (int count = RunOnce(); count > 0; count = RunOnce())
                total += count;
            return total;
        }
    }
}
