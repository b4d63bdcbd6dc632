/*
 * Runs member-account services over an in-memory MetaModel and a Services instance built with null
 * collaborators; the other services, also built with null stores, see the assets saved through
 * _services. The tests cover how MemberAccountTracker keeps answering from what it has read until
 * an asset-changed event for the member is published, how an invited member is completed once, and
 * how activity lands on a member's single Access asset at most once per day.
 */
using System;
using System.Linq;
using ElviRa;
using ElviRa.Data;
using ElviRa.Eventing;
using ElviRa.Meta;
using ElviRa.Meta.EventDefinitions;
using ElviRa.Security;
using ElviRa.UnauthenticatedServices;
using ElviRa.Utility;
using Xunit;

public class MemberAccountTests
{
    private readonly IMetaModel _meta = new MetaModel();
    private readonly Services _services;

    public MemberAccountTests()
    {
        _services = new Services(_meta, null, null, Oid.Null);
    }

    /// <summary>
    /// Gives the tracker a store locator that resolves to null.
    /// </summary>
    private class NoStore : ILocatorFor<IDataStore>
    {
        public IDataStore Resolve() => null;
    }

    /// <summary>
    /// The moment is stripped, so the returned Oid names the asset across later saves instead of
    /// one version of it.
    /// </summary>
    private Oid Save(StandardAsset asset) => _services.Save(asset).Momentless;

    /// <summary>
    /// Builds a Member asset from name-value pairs, saves it and returns its momentless Oid.
    /// </summary>
    private Oid NewMember(params (string name, object value)[] values) => Save(AssetHost.NewAsset(_meta, "Member", values));

    [Fact]
    public void TrackerReadsAccountsAndForgetsThemWhenTheMemberChanges()
    {
        var role = new StandardAsset(_meta.GetAssetType("Role"));
        role.SetAttributeValue("Name", "Team Member");
        var member = NewMember(("Name", "Ann"), ("DefaultRole", Save(role)), ("ProfileKey", "pk-ann"));
        var events = new DomainEvents(_meta, null);
        var tracker = new MemberAccountTracker(_meta, new NoStore(), events);
        int id = (int)member.Key;

        Assert.True(tracker.IsLoginAllowed(id));
        Assert.Equal("Team Member", tracker.DefaultRoleName(id));
        Assert.Equal("pk-ann", tracker.ProfileKey(id));
        // An ID that no member has is not allowed to log in.
        Assert.False(tracker.IsLoginAllowed(4711));

        var disable = new StandardAsset(member);
        disable.SetAttributeValue("IsLoginDisabled", true);
        Save(disable);
        // The save alone does not reach the tracker, which still answers from what it read
        // earlier; only the changed event published below makes it read the member again.
        Assert.True(tracker.IsLoginAllowed(id));
        events.Publish(new EventEntry(member, 0, Oid.Null, new AssetChangedEventDefinition("Changed", member.AssetType)));
        Assert.False(tracker.IsLoginAllowed(id));
    }

    [Fact]
    public void PendingMemberIsCompletedOnce()
    {
        // A collaborator without a username counts as pending, while the one created with a
        // username counts as completed, so Get returns null for it.
        var invited = NewMember(("Name", "Guest"), ("Nickname", "G"), ("IsCollaborator", true)).Token;
        var done = NewMember(("Name", "Done"), ("Username", "done"), ("IsCollaborator", true)).Token;
        var pending = new PendingMemberService(null, _meta);

        Assert.Equal("G", pending.Get(invited).GetAttributeValue("Nickname"));
        Assert.Null(pending.Get(done));
        // Completing fills username, password, name, nickname and phone, after which the token no
        // longer finds a pending member.
        pending.Complete(invited, "guest", "pw", "Guest Person", "GP", "555");

        Assert.Null(pending.Get(invited));
        var query = new Query2(Oid.FromToken(invited, _meta));
        query.Select("Username");
        query.Select("Phone");
        var member = _services.Retrieve(query).GetOnlyAsset();
        Assert.Equal("guest", member.GetAttributeValue("Username"));
        Assert.Equal("555", member.GetAttributeValue("Phone"));
        // A second completion with the same token fails with this message, so each token can be
        // completed once.
        Assert.Equal("InviteMember'Token'NotValid", Assert.Throws<ElviRa.DataException>(() => pending.Complete(invited, "x", "y", "z", "w", "v")).Message);
    }

    [Fact]
    public void ActivityIsLoggedOncePerDayOnTheMembersAccessAsset()
    {
        var member = NewMember(("Name", "Ann"));
        var start = new DateTime(2026, 3, 1, 8, 0, 0, DateTimeKind.Utc);
        // Each of the first two calls uses a new logger, so the once-a-day rule holds across
        // instances.
        new ActivityLoggingService(_meta, null).LogActivity((int)member.Key, "first", start);
        new ActivityLoggingService(_meta, null).LogActivity((int)member.Key, "same day", start.AddHours(5));
        var logger = new ActivityLoggingService(_meta, null);
        logger.LogActivity((int)member.Key, "next day", start.AddDays(2));

        var access = _meta.GetAssetType("Access");
        var query = new Query2(access);
        query.Select("UserAgent");
        query.Select("AccessedAt");
        query.Select("By");
        // After three calls there is exactly one Access asset: the same-day call adds nothing, and
        // the later day's values end up on that single asset.
        var logged = Assert.Single(_services.Retrieve(query).Assets);
        Assert.Equal("next day", logged.GetAttributeValue("UserAgent"));
        Assert.Equal(start.AddDays(2), logged.GetAttributeValue("AccessedAt"));
        Assert.Equal(member, logged.GetAttributeValue("By"));
        // Local times are refused with ArgumentException; only UTC times are accepted.
        Assert.Throws<ArgumentException>(() => logger.LogActivity((int)member.Key, "local", DateTime.Now));
    }
}
