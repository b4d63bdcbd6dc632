/*
 * Saves activities to named streams with ActivityStreamService on the PostgreSQL schema and reads
 * them back. The tests cover paging from a time or from an activity id in either direction,
 * counting, filtering by verb and by the reader's rights, storing a repeated activity once, and
 * handling a notification batch without a licence. Every activity comes from one builder that puts
 * it in project Scope:1000 with a given security mask. The builder times each activity a set
 * number of minutes after a fixed start.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa;
using ElviRa.Data;
using ElviRa.EventStore.ActivityStreams;
using ElviRa.Licensing;
using ElviRa.Licensing.Managers;
using ElviRa.Meta;
using ElviRa.ServiceLocator;
using Xunit;

[Collection("PostgreSQL")]
public class ActivityStreamTests
{
    /// <summary>
    /// A fixed base time. Activities placed whole minutes after it give predictable anchors for
    /// paging.
    /// </summary>
    private static readonly DateTime Start = new DateTime(2024, 3, 1, 9, 0, 0, DateTimeKind.Utc);
    private readonly PostgreSqlSchema _db;
    private readonly IMetaModel _meta = new MetaModel();

    public ActivityStreamTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    /// <summary>
    /// The summary is the verb followed by the asset, which is what the assertions compare. The
    /// default mask is "0", and an activity with that mask was visible to member 101, who has no
    /// rights row.
    /// </summary>
    private static Activity Activity(Verb verb, int minutes, string asset, string securityMask = "0")
    {
        var activity = new Activity();
        activity.AddHeader("Project", "Scope:1000");
        activity.AddHeader("SecurityMask", securityMask);
        // Each built activity gets its own GUID. Saving the same instance twice therefore repeats
        // it.
        activity.AddHeader("SourceGUID", Guid.NewGuid());
        activity.Body.verb = verb;
        activity.Body.time = Start.AddMinutes(minutes);
        activity.Body.summary = verb + " " + asset;
        activity.Body.@object = new AssetDTO { id = asset, assetType = "Story", displayName = asset };
        return activity;
    }

    /// <summary>
    /// Builds the reader's oid. Reads are filtered by this member's rights in the activity's
    /// project.
    /// </summary>
    private Oid Member(int id) { return new Oid(_meta.GetAssetType("Member"), id); }

    private IEnumerable<string> Summaries(IEnumerable<Activity> activities) { return activities.Select(a => a.Body.summary); }

    [Fact]
    public void SavedActivitiesAreReadBackNewestFirstAndCounted()
    {
        var service = new ActivityStreamService(_db.Store, _meta);
        service.SaveActivities("Story:5", new[] { Activity(Verb.Created, 1, "Story:5"), Activity(Verb.Updated, 2, "Story:5"), Activity(Verb.Closed, 3, "Story:5") });

        // The anchor is an hour after start, after all three activities, so a backward read
        // returns them all.
        var page = service.GetActivities("Story:5", Start.AddHours(1), DirectionFilter.Back, 10, new Verb[0], Member(101)).ToList();
        Assert.Equal(new[] { "Closed Story:5", "Updated Story:5", "Created Story:5" }, Summaries(page));
        // The object is read back as an AssetDTO, not as an untyped value.
        Assert.IsType<AssetDTO>(page[0].Body.@object);
        Assert.Equal(3, service.GetActivityCount("Story:5"));
        Assert.True(service.HasActivity("Story:5"));
        Assert.False(service.HasActivity("Story:404"));
    }

    [Fact]
    public void PagesRunFromAnAnchorDateOrActivityInEitherDirection()
    {
        var service = new ActivityStreamService(_db.Store, _meta);
        var activities = new[] { Activity(Verb.Created, 1, "Story:6"), Activity(Verb.Updated, 2, "Story:6"), Activity(Verb.Updated, 3, "Story:6"), Activity(Verb.Closed, 4, "Story:6") };
        service.SaveActivities("Story:6", activities);

        // The anchor is exclusive. Backward from minute 3 gives minutes 2 and 1. Forward from
        // minute 2 gives minutes 4 and 3, still listed newest first.
        Assert.Equal(new[] { "Updated Story:6", "Created Story:6" }, Summaries(service.GetActivities("Story:6", Start.AddMinutes(3), DirectionFilter.Back, 10, new Verb[0], Member(101))));
        Assert.Equal(new[] { "Closed Story:6", "Updated Story:6" }, Summaries(service.GetActivities("Story:6", Start.AddMinutes(2), DirectionFilter.Forward, 10, new Verb[0], Member(101))));
        // Forward with a limit of 1 takes the oldest activity after the anchor (minute 1), not the
        // newest.
        Assert.Equal(new[] { "Created Story:6" }, Summaries(service.GetActivities("Story:6", Start, DirectionFilter.Forward, 1, new Verb[0], Member(101))));
        // The id is read from the saved instance and used as an anchor in place of a time.
        var anchor = activities[1].Body.id;
        Assert.Equal(new[] { "Created Story:6" }, Summaries(service.GetActivities("Story:6", anchor, DirectionFilter.Back, 10, new Verb[0], Member(101))));
        Assert.Equal(new[] { "Closed Story:6", "Updated Story:6" }, Summaries(service.GetActivities("Story:6", anchor, DirectionFilter.Forward, 10, new Verb[0], Member(101))));

        // Saved after the anchor, but it happened before it.
        service.SaveActivities("Story:6", new[] { Activity(Verb.Created, 0, "Story:6") });
        // The minute-0 creation is listed after the minute-1 creation, because the page follows
        // activity time, not save order.
        Assert.Equal(new[] { "Created Story:6", "Created Story:6" }, Summaries(service.GetActivities("Story:6", anchor, DirectionFilter.Back, 10, new Verb[0], Member(101))));
    }

    [Fact]
    public void VerbsAndTheMembersRightsInTheProjectFilterTheStream()
    {
        var service = new ActivityStreamService(_db.Store, _meta);
        // Only the update carries mask "4".
        service.SaveActivities("Story:7", new[] { Activity(Verb.Created, 1, "Story:7"), Activity(Verb.Updated, 2, "Story:7", "4") });
        // Member 103 gets RightsMask 6 in scope 1000, which matches the activities' project
        // header. 6 contains the 4 bit, so that member sees the masked update. Member 101 has no
        // row and sees only the mask-0 creation.
        _db.Insert("EffectiveACL", "ScopeID", 1000, "MemberID", 103, "RoleID", 1, "RightsMask", 6L);

        Assert.Equal(new[] { "Created Story:7" }, Summaries(service.GetActivities("Story:7", Start.AddHours(1), DirectionFilter.Back, 10, new Verb[0], Member(101))));
        Assert.Equal(new[] { "Updated Story:7", "Created Story:7" }, Summaries(service.GetActivities("Story:7", Start.AddHours(1), DirectionFilter.Back, 10, new Verb[0], Member(103))));
        // A non-empty verb list keeps only activities with those verbs.
        Assert.Equal(new[] { "Updated Story:7" }, Summaries(service.GetActivities("Story:7", Start.AddHours(1), DirectionFilter.Back, 10, new[] { Verb.Updated }, Member(103))));
    }

    [Fact]
    public void AnActivitySavedAgainOrInAnotherStreamIsStoredOnce()
    {
        var service = new ActivityStreamService(_db.Store, _meta);
        var created = Activity(Verb.Created, 1, "Story:8");
        service.SaveActivities("Story:8", new[] { created });
        // The dictionary overload saves the same instance to two streams in one call, one of them
        // a second time.
        service.SaveActivities(new Dictionary<string, ICollection<Activity>> { { "Story:8", new[] { created } }, { "Member:101:Subscriptions", new[] { created } } });

        // Each stream holds one copy, whether the activity was saved again to the same stream or
        // added to another.
        Assert.Equal(1, service.GetActivityCount("Story:8"));
        Assert.Equal(1, service.GetActivityCount("Member:101:Subscriptions"));
    }

    [Fact]
    public void NotificationsDoNothingWithoutTheirLicence()
    {
        // Anything that resolves IDataStore through the locator gets this test's store.
        Locator.Register<IDataStore>(() => _db.Store);
        var batch = new StreamBatch(_meta, new ActivityStreamService(_db.Store, _meta));
        batch.AddToStream("Story:9", Activity(Verb.Created, 1, "Story:9"));

        // No licence is installed here, so the batch must still hold only the stream it was given.
        new Notifcations(_meta).Handle(batch);

        Assert.Equal(new[] { "Story:9" }, batch.Streams.Keys);
    }
}
