using System;
using System.Collections.Generic;
using System.Diagnostics;
using ElviRa.EventTracing;
using Xunit;

public class TelemetryTests
{
    /// <summary>
    /// Mono's EventSource dispatches nothing, so this shows only that each event method runs with
    /// its environment context outside a web host: an event whose id picked the wrong reflected
    /// method would index past its arguments and throw.
    /// </summary>
    [Fact]
    public void EventSourcesWriteTheirEventsOutsideAWebHost()
    {
        using (var queue = new EventQueueEventSource())
        using (var subscription = new MetaStreamSubscriptionEventSource())
        {
            queue.Enqueued(3);
            queue.Dequeued(40L, 2);
            subscription.EventProcessed(1.5);
        }
    }

    private class Capture : TraceListener
    {
        public readonly List<string> Lines = new List<string>();
        public override void Write(string message) { }
        public override void WriteLine(string message) { }
        public override void WriteLine(string message, string category) { Lines.Add(category + "|" + message); }
    }

    [Fact]
    public void TransactionContextIsTraced()
    {
        var capture = new Capture();
        Trace.Listeners.Add(capture);
        try
        {
            TransactionTrace trace = new NewRelicTransactionTrace();
            trace.AddContext("v1.bulk.result.Created", 4);
        }
        finally
        {
            Trace.Listeners.Remove(capture);
        }
        Assert.Contains("TransactionTrace|v1.bulk.result.Created: 4", capture.Lines);
    }
}
