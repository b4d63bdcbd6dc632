/*
 * Saves assets through Services backed by the asset database, then runs AuditSubscription through
 * a CatchupSubscriptionRunner and reads the meta events it wrote to the MetaStreamService. The
 * member is saved by services acting as Oid.Null. The scope and story are saved by services acting
 * as that member. A first RunOnce handles the setup saves, and CatchUp then handles the story's
 * create and update. The events must record the actor, the prior version and each changed
 * attribute with old, new and display values.
 */
using System.Linq;
using ElviRa;
using ElviRa.EventStore;
using ElviRa.Eventing;
using ElviRa.EventStore.MetaStream;
using ElviRa.Meta;
using ElviRa.ServiceHost.Eventing;
using Xunit;

/// <summary>
/// In the PostgreSQL collection, so that it runs apart from the other tests that register services
/// in the locator.
/// </summary>
[Collection("PostgreSQL")]
public class AuditSubscriptionTests : IClassFixture<AssetDatabase>
{
    private readonly AssetDatabase _database;

    public AuditSubscriptionTests(AssetDatabase database)
    {
        _database = database;
    }

    [Fact]
    public void AuditedSavesBecomeMetaEvents()
    {
        var meta = new MetaModel();
        var store = _database.Store;
        var system = new Services(meta, store, null, Oid.Null);
        var member = new StandardAsset(meta.GetAssetType("Member"));
        member.SetAttributeValue("Name", "Ann");
        var ann = system.Save(member).Momentless;
        var services = new Services(meta, store, null, ann);

        var scope = new StandardAsset(meta.GetAssetType("Scope"));
        scope.SetAttributeValue("Name", "Project");
        var project = services.Save(scope).Momentless;
        var metaStream = new MetaStreamService(store);
        var subscription = new AuditSubscription(store, meta, metaStream, new MetaEventHelper(meta, store), AuditSubscription.PendingEventsLimit.None);
        var runner = new CatchupSubscriptionRunner<EventEntry, AuditSubscription.Milepost>(subscription);
        // Handles the saves made so far. The first of the three events read back later comes from
        // here.
        Assert.Equal(1, runner.RunOnce());

        var story = new StandardAsset(meta.GetAssetType("Story"));
        story.SetAttributeValue("Name", "First");
        story.SetAttributeValue("Scope", project);
        story.SetAttributeValue("Estimate", 2.5);
        // Saving the same instance twice yields two oids with different moments. The second save
        // becomes an update whose prior is the first.
        var created = services.Save(story);
        story.SetAttributeValue("Name", "Renamed");
        story.AddAttributeValue("Owners", ann);
        var changed = services.Save(story);
        Assert.Equal(2, runner.CatchUp());

        // Reads from the start of the stream, up to 10 events.
        var events = metaStream.GetEventsAfter(0, 10).ToList();
        Assert.Equal(3, events.Count);
        var create = events[1].Body;
        Assert.Equal(created.Token, create.Asset);
        Assert.Equal(ann.Token, create.Member);
        Assert.False(create.HasPrior);
        // A relation change carries the target's token, its display name and the IsOid flag.
        Assert.Contains(create.Changes, change => change.Name == "Scope" && change.NewValue == project.Token && change.NewDisplayValue == "Project" && change.IsOid);
        // Numbers are recorded as text: the estimate 2.5 becomes "2.5".
        Assert.Contains(create.Changes, change => change.Name == "Estimate" && change.NewValue == "2.5");

        var update = events[2].Body;
        Assert.Equal(changed.Token, update.Asset);
        Assert.True(update.HasPrior);
        Assert.Equal(created.Token, update.PriorAsset);
        var name = Assert.Single(update.Changes, change => change.Name == "Name");
        Assert.Equal(("First", "Renamed"), (name.OldValue, name.NewValue));
        var owner = Assert.Single(update.Changes, change => change.Name == "Owners");
        Assert.Equal((ChangeVerb.Added, ann.Token, "Ann"), (owner.Change, owner.NewValue, owner.NewDisplayValue));
        // Attributes left unchanged by the second save do not appear in the update's changes.
        Assert.DoesNotContain(update.Changes, change => change.Name == "Estimate" || change.Name == "Scope");
    }
}
