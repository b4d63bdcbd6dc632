/*
 * Exercises the relational store's login lookups and the password reset ticket against members
 * that the shared PostgreSQL fixture seeds. Each test builds its own LoginGetService over the
 * fixture's store, so results depend only on the seeded rows and on what the tests insert. One
 * test adds a further member and login of its own.
 */
using System;
using ElviRa.Domain;
using ElviRa.Security;
using Xunit;

/// <summary>
/// Classes in this collection share one PostgreSqlSchema instance, so the schema is loaded and
/// seeded once and rows inserted by one class are visible to the others.
/// </summary>
[Collection("PostgreSQL")]
public class LoginLookupTests
{
    private readonly PostgreSqlSchema _db;

    public LoginLookupTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    [Fact]
    public void ResetLooksUpTheLoginByUsernameOrEmailAndTheTicketVerifies()
    {
        var logins = new LoginGetService(_db.Store);
        var byName = logins.GetUserInfoForReset("alice");
        // The same member is looked up once by username and once by e-mail, so both routes must
        // resolve to one login with all of its fields filled.
        var byEmail = logins.GetUserInfoForReset("alice@example.com");

        Assert.Equal(101, byName.MemberId);
        Assert.Equal("alice@example.com", byName.Email);
        Assert.Equal("alice", byEmail.Username);
        // The fixture gives exactly one login this e-mail.
        Assert.Equal(1, logins.GetNumberOfLogins("alice@example.com"));

        var key = new byte[] { 7, 7, 7 };
        // The inner ticket is signed with the key and turned into bytes, and the outer constructor
        // reads those bytes back, so the assertions check that the user ID and the signature
        // survive the round trip.
        var ticket = new PasswordResetTicket(new PasswordResetTicket(key, (int)byName.MemberId).GetBytes());
        Assert.Equal(101, ticket.UserId);
        Assert.True(ticket.Verify(key));
    }

    [Fact]
    public void DisabledOrUnknownLoginsAreNotFound()
    {
        var logins = new LoginGetService(_db.Store);
        // The fixture seeds this member with logins disabled, so the lookup returns a result whose
        // MemberId is null rather than a null result.
        Assert.Null(logins.GetUserInfoForReset("bob").MemberId);
        Assert.Null(logins.GetUserInfoForReset("nobody@example.com").MemberId);
        Assert.Equal(0, logins.GetNumberOfLogins("bob@example.com"));
        // Lookup by ID also leaves out the disabled member.
        Assert.Null(logins.GetUserById(102).MemberId);
        Assert.Equal("admin", logins.GetUserById(20).Username);
    }

    [Fact]
    public void ResetKeyHashIsReadForTheLogin()
    {
        // Only this member gets a ResetKeyHash, and the fixture's members have none, so 101 gives
        // null below.
        _db.Insert("Member", "ID", 105, "AuditBegin", 1, "Name", "dave");
        _db.Insert("Login", "ID", 105, "Username", "dave", "ResetKeyHash", new byte[] { 1, 2, 3 });
        var logins = new LoginGetService(_db.Store);
        Assert.Equal(new byte[] { 1, 2, 3 }, logins.GetResetKeyHash(105));
        Assert.Null(logins.GetResetKeyHash(101));
    }

    [Fact]
    public void ResetTicketFailsWhenExpiredOrSignedWithAnotherKey()
    {
        var key = new byte[] { 7, 7, 7 };
        // A negative lifetime makes a ticket that has already expired, so it fails even with the
        // right key.
        Assert.False(new PasswordResetTicket(key, 101, TimeSpan.FromSeconds(-1)).Verify(key));
        Assert.False(new PasswordResetTicket(key, 101).Verify(new byte[] { 8 }));
        // A single byte cannot be read as a ticket and is refused with a SecurityException.
        Assert.Throws<System.Security.SecurityException>(() => new PasswordResetTicket(new byte[] { 1 }));
    }
}
