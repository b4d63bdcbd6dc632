/*
 * Tests MetaStreamService over the shared PostgreSQL fixture. Each saved event advances the stream
 * revision by one, events read back after a given revision come in order with their bodies intact,
 * and a service holding an out-of-date revision is refused once. Every test first reads the
 * current revision and works relative to it, because other tests also write to the same stream.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Data;
using ElviRa.EventStore;
using ElviRa.EventStore.MetaStream;
using Xunit;

[Collection("PostgreSQL")]
public class MetaStreamTests
{
    private readonly PostgreSqlSchema _db;

    public MetaStreamTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    /// <summary>
    /// Builds a one-change event for the given asset token; only the asset differs between events,
    /// and that is what the tests compare.
    /// </summary>
    private static MetaEvent Event(string asset)
    {
        return new MetaEvent(new MetaEventBody
        {
            Asset = asset, AssetType = "Story", Member = "Member:20", EventType = "Changed", Timestamp = DateTime.UtcNow,
            Changes = new List<MetaChange> { new MetaChange { Name = "Name", Change = ChangeVerb.Set, NewValue = "Renamed" } }
        });
    }

    [Fact]
    public void SavedEventsComeBackAfterARevisionInOrder()
    {
        var stream = new MetaStreamService(_db.Store);
        var start = stream.GetCurrentRevision();
        var committed = new List<MetaEvent>();
        // Raised once per saved event, as the count below shows.
        stream.MetaEventCommitted += (sender, e) => committed.Add(e.MetaEvent);
        stream.SaveEvent(Event("Story:5:10"));
        stream.SaveEvent(Event("Story:6:11"));

        // A fresh service reads the revision from the database, which shows that both saves were
        // stored.
        Assert.Equal(start + 2, new MetaStreamService(_db.Store).GetCurrentRevision());
        var events = new MetaStreamService(_db.Store).GetEventsAfter(start, 10).ToList();
        Assert.Equal(new[] { "Story:5:10", "Story:6:11" }, events.Select(e => e.Body.Asset));
        Assert.Equal(new[] { start + 1, start + 2 }, events.Select(e => e.StreamRevision));
        Assert.Equal("Renamed", events[0].Body.Changes.Single().NewValue);
        Assert.Equal(2, committed.Count);
        // The given revision itself is excluded, and the second argument caps how many events come
        // back.
        Assert.Equal(new[] { "Story:6:11" }, stream.GetEventsAfter(start + 1, 10).Select(e => e.Body.Asset));
        Assert.Single(stream.GetEventsAfter(start, 1));
    }

    [Fact]
    public void StaleRevisionClashesOnceAndTheNextSaveReadsTheStreamAgain()
    {
        var first = new MetaStreamService(_db.Store);
        var second = new MetaStreamService(_db.Store);
        // Both services start from the same stream revision; after both saves, first still holds
        // the revision from before second's save.
        first.SaveEvent(Event("Story:7:12"));
        second.SaveEvent(Event("Story:8:13"));

        // first's next revision is already taken by second's event, so the store's uniqueness rule
        // refuses the save; after that failure first reads the stream again, and the retry
        // succeeds.
        Assert.Throws<UniquenessException>(() => first.SaveEvent(Event("Story:9:14")));
        first.SaveEvent(Event("Story:9:14"));
        // The retried event lands one revision past the one second saw.
        Assert.Equal(second.GetCurrentRevision() + 1, first.GetCurrentRevision());
        Assert.Equal("Story:9:14", first.GetEventsAfter(first.GetCurrentRevision() - 1, 10).Single().Body.Asset);
    }

    [Fact]
    public void FailingListenerIsReportedAfterTheEventIsStored()
    {
        var stream = new MetaStreamService(_db.Store);
        stream.MetaEventCommitted += (sender, e) => { throw new InvalidOperationException("listener"); };
        // The listener's exception reaches the caller, yet the event was already written, as the
        // read below shows.
        Assert.ThrowsAny<Exception>(() => stream.SaveEvent(Event("Story:10:15")));
        Assert.Equal("Story:10:15", stream.GetEventsAfter(stream.GetCurrentRevision() - 1, 10).Single().Body.Asset);
    }
}
