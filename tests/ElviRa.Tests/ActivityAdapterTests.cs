/*
 * Runs the chain from saved assets to activity streams against the asset database. Assets saved
 * through the host's services become audited saves. The audit runner turns those saves into meta
 * events. The stream runner passes each new meta event through an ActivityAdapter into the
 * activity stream service. The stream runner starts at the meta stream revision taken just after
 * setup, so it relays only the story's create and close events. The test then reads the streams
 * back as the member who saved the story.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa;
using ElviRa.EventStore.ActivityStreams;
using ElviRa.EventStore.MetaStream;
using ElviRa.Eventing;
using ElviRa.EventTracing;
using ElviRa.Relational;
using ElviRa.ServiceHost.Eventing;
using Xunit;

/// <summary>
/// In the PostgreSQL collection, so that it runs apart from the other tests that register services
/// in the locator.
/// </summary>
[Collection("PostgreSQL")]
public class ActivityAdapterTests : IClassFixture<AssetDatabase>
{
    private readonly AssetDatabase _database;

    /// <summary>
    /// xUnit hands in the shared class fixture, which has loaded the schema into the asset
    /// database.
    /// </summary>
    public ActivityAdapterTests(AssetDatabase database)
    {
        _database = database;
    }

    [Fact]
    public void MetaEventsBecomeActivitiesOnTheStreamsOfTheAssetItsRelationsAndRooms()
    {
        var store = _database.Store;
        var host = new AssetHost(store);
        var meta = host.Meta;
        // These are saved through the host's services, which act as Oid.Null. The story saved
        // later is the only asset saved by the member.
        var ann = host.Services.Save(AssetHost.NewAsset(meta, "Member", ("Name", "Ann"), ("Email", "ann@example.test"))).Momentless;
        var project = host.Services.Save(AssetHost.NewAsset(meta, "Scope", ("Name", "Project"))).Momentless;
        var room = host.Services.Save(AssetHost.NewAsset(meta, "Room", ("Name", "Team room"), ("Scope", project))).Momentless;
        // The room's scope is saved inline, so this room belongs to a different scope than the
        // project. Its stream must stay empty.
        var elsewhere = host.Services.Save(AssetHost.NewAsset(meta, "Room", ("Name", "Other room"), ("Scope", host.Services.Save(AssetHost.NewAsset(meta, "Scope", ("Name", "Other")))))).Momentless;
        // Gives the member a rights row on the project with RightsMask -1, which has every bit of
        // the 64-bit mask set. Every read passes the member as the reader, and activities are
        // filtered by the reader's rights in their project.
        var grant = new Batch();
        var acl = new InsertStatement("EffectiveACL");
        acl.Insert("ScopeID", Expression.Literal(project.Key, System.Data.DbType.Int32));
        acl.Insert("MemberID", Expression.Literal(ann.Key, System.Data.DbType.Int32));
        acl.Insert("RightsMask", Expression.Literal(-1L, System.Data.DbType.Int64));
        grant.Statements.Add(acl);
        store.Execute(grant);

        var metaStream = new MetaStreamService(store);
        var activities = new ActivityStreamService(store, meta);
        // Captures the revision before any story event exists. The stream runner skips earlier
        // meta events and relays only those written after this point.
        var start = new MetaStreamSubscription.Milepost { MaxSequence = metaStream.GetCurrentRevision() };
        var audits = new CatchupSubscriptionRunner<EventEntry, AuditSubscription.Milepost>(
            new AuditSubscription(store, meta, metaStream, new MetaEventHelper(meta, store), AuditSubscription.PendingEventsLimit.None));
        var streams = new CatchupSubscriptionRunner<MetaEvent, MetaStreamSubscription.Milepost>(
            new MetaStreamSubscription(new ActivityAdapter(meta, activities), metaStream, new MetaStreamSubscriptionEventSource()), start);

        // These services act as the member, so the story's events name the member as actor.
        var services = new Services(meta, store, null, ann);
        var story = services.Save(AssetHost.NewAsset(meta, "Story", ("Name", "First"), ("Scope", project))).Momentless;
        audits.RunOnce();
        meta.GetOperation("Story.Close").Execute(story, services, null, "done");
        audits.CatchUp();
        // The two meta events are the story's creation and its close. Each must be relayed once.
        Assert.Equal(2, streams.CatchUp());

        // Reads up to 10 activities backwards from a minute in the future, so everything just
        // written falls before the anchor. The empty verb list applies no verb filter.
        IList<Activity> Read(Oid stream) => activities.GetActivities(stream.Token, DateTime.UtcNow.AddMinutes(1), DirectionFilter.Back, 10, new List<Verb>(), ann).ToList();
        var onStory = Read(story);
        // A backward read returns the newest activity first, so index 1 is the creation.
        Assert.Equal(new[] { "Closed", "Created" }, onStory.Select(activity => activity.Body.verb.ToString()));
        Assert.Equal("Ann Created Story 'First'", onStory[1].Body.summary);
        Assert.Equal("Ann", onStory[1].Body.actor.displayName);
        Assert.Equal("ann@example.test", onStory[1].Body.actor.email);
        // The creation's target lists one Change per set attribute. The Scope change carries the
        // project as an activity object with a display name, not just an oid.
        var scopeChange = onStory[1].Body.target.OfType<Change>().Single(change => change.Name == "Scope");
        Assert.Equal("Project", ((IActivityObject)scopeChange.NewValue).displayName);
        // The same two activities also land on the actor's stream, the scope's stream and the
        // stream of the room in that scope.
        Assert.Equal(2, Read(ann).Count);
        Assert.Equal(2, Read(project).Count);
        Assert.Equal(2, Read(room).Count);
        Assert.Empty(Read(elsewhere));
    }
}
