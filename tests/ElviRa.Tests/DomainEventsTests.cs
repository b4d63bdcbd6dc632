/*
 * Tests how DomainEvents routes a published EventEntry to its typed events. Which events fire
 * depends on the definition type, on the asset type of the entry's oid and, for attribute changes,
 * on the attribute itself. Publish runs every matching handler even when some of them throw, then
 * throws a single MultiException that holds all of their failures.
 */
using System;
using System.Collections.Generic;
using ElviRa;
using ElviRa.Eventing;
using ElviRa.Meta;
using ElviRa.Meta.EventDefinitions;
using Xunit;

public class DomainEventsTests
{
    private readonly IMetaModel _meta = new MetaModel();

    private EventEntry Entry(string assetType, IEventDefinition definition) =>
        new EventEntry(new Oid(_meta.GetAssetType(assetType), 1001, 7), 6, new Oid(_meta.GetAssetType("Member"), 20), definition);

    [Fact]
    public void EveryHandlerRunsAndTheirFailuresComeBackTogether()
    {
        var events = new DomainEvents(_meta, null);
        var raised = new List<string>();
        events.DataChanged += (sender, args) => raised.Add("data");
        events.AssetChanged += (sender, args) => throw new InvalidOperationException("asset handler");
        events.MemberChanged += (sender, args) => { raised.Add("member " + args.MemberOid.Token); throw new InvalidOperationException("member handler"); };
        events.ScopeChangedScheme += (sender, args) => raised.Add("scope");

        // An asset change on a Member fires DataChanged, AssetChanged and MemberChanged but not
        // ScopeChangedScheme; DataChanged runs first, and the two handlers that throw are both
        // collected.
        var failure = Assert.Throws<MultiException>(() => events.Publish(Entry("Member", new AssetChangedEventDefinition("Changed", _meta.GetAssetType("Member")))));
        Assert.Equal(2, failure.Count);
        Assert.Equal(new[] { "data", "member Member:1001:7" }, raised);
    }

    [Fact]
    public void EventsFollowTheDefinitionTypeAndAssetType()
    {
        var events = new DomainEvents(_meta, null);
        var raised = new List<string>();
        events.ScopeChangedScheme += (sender, args) => raised.Add("scheme");
        events.AttributeAdded += (sender, args) => raised.Add("added " + args.RelevantAttribute.Token);
        events.MemberChanged += (sender, args) => raised.Add("member");

        // Only a change to Scope.Scheme raises ScopeChangedScheme, and Scope.Owner raises nothing
        // subscribed here; a Story asset change does not raise MemberChanged, and
        // InvitedToSpaceEvent reaches none of these handlers.
        events.Publish(Entry("Scope", new AttributeChangedEventDefinition("Changed", _meta.GetAttributeDefinition("Scope.Scheme"))));
        events.Publish(Entry("Scope", new AttributeChangedEventDefinition("Changed", _meta.GetAttributeDefinition("Scope.Owner"))));
        events.Publish(Entry("Story", new AttributeAddedEventDefinition("Added", _meta.GetAttributeDefinition("Story.Owners"))));
        events.Publish(Entry("Story", new AssetChangedEventDefinition("Changed", _meta.GetAssetType("Story"))));
        events.Publish(new InvitedToSpaceEvent(Oid.Null, Oid.Null, new Oid[0], DateTime.UtcNow));

        Assert.Equal(new[] { "scheme", "added Story.Owners" }, raised);
    }
}
