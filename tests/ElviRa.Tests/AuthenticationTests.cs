/*
 * Checks login and tickets against the PostgreSQL schema and its seeded members.
 * RelationalAuthenticator checks the password, DelegatedAuthenticator trusts the given name, and
 * WindowsIntegratedAuthenticator takes the name from the thread's principal. Each issues a Ticket
 * signed with the shared key for one hour. The constructor installs licensing settings for each
 * test and Dispose removes them, so the cap lowered in one test does not carry into another. The
 * last tests cover Ticket verification and salted PasswordHash values on their own.
 */
using System;
using System.Security;
using System.Security.Principal;
using System.Threading;
using ElviRa.Licensing;
using ElviRa.Security;
using Xunit;

[Collection("PostgreSQL")]
public class AuthenticationTests : IDisposable
{
    private static readonly byte[] Key = { 1, 2, 3, 4, 5, 6, 7, 8 };
    private readonly PostgreSqlSchema _db;

    public AuthenticationTests(PostgreSqlSchema db)
    {
        _db = db;
        LicensingSettings.Install(new LicensingSettings("Test", false, 10));
    }

    public void Dispose()
    {
        LicensingSettings.Install(null);
    }

    private RelationalAuthenticator Authenticator()
    {
        // The authenticator issues tickets for the "ElviRa" identity. A ticket checked against
        // another identity name fails to verify.
        return new RelationalAuthenticator(_db, "ElviRa", Key, TimeSpan.FromHours(1));
    }

    [Fact]
    public void MemberStoredInTheDatabaseGetsATicketThatVerifies()
    {
        var authenticator = Authenticator();
        var ticket = authenticator.Authenticate("alice", "secret");

        Assert.Equal(101, ticket.MemberID);
        Assert.Equal("alice", ticket.Principal);
        // A ticket rebuilt from its bytes equals the original, and Validate accepts it without
        // throwing.
        var copy = new Ticket(ticket.ToBinary());
        Assert.True(copy == ticket);
        authenticator.Validate(copy);
    }

    [Fact]
    public void WrongPasswordUnknownUserAndDisabledLoginAreRefused()
    {
        var authenticator = Authenticator();
        // A wrong password, an unknown login and a disabled login all fail with the same message.
        foreach (var attempt in new[] { new[] { "alice", "wrong" }, new[] { "nobody", "secret" }, new[] { "bob", "hunter2" } })
        {
            var ex = Assert.Throws<SecurityException>(() => authenticator.Authenticate(attempt[0], attempt[1]));
            Assert.Equal("Violation'Authentication'InvalidLogin", ex.Message);
        }
    }

    [Fact]
    public void ActiveUserCapRefusesAllButTheAdministrator()
    {
        var count = Authenticator().ActiveCount;
        // A member added with usesLicense false does not raise the active count.
        _db.AddMember(104, "carol", "carol", "carol@example.com", usesLicense: false);
        Assert.Equal(count, Authenticator().ActiveCount);
        var ticket = Authenticator().Authenticate("alice", "secret");
        var admin = Authenticator().Authenticate("admin", "root");
        // Both tickets were issued first. The cap is then set one below the active count.
        LicensingSettings.Install(new LicensingSettings("Test", false, count - 1));

        var authenticator = Authenticator();
        // Over the cap, a regular login is refused and its earlier ticket stops being valid. The
        // administrator can still log in and keep a valid ticket.
        Assert.Throws<LicensingUserLimitExceededException>(() => authenticator.Authenticate("alice", "secret"));
        Assert.False(authenticator.IsValid(ticket));
        Assert.True(authenticator.IsValid(admin));
        Assert.Equal(20, authenticator.Authenticate("admin", "root").MemberID);
    }

    [Fact]
    public void DelegatedAuthenticatorTrustsThePrincipalButNotAnUnknownOne()
    {
        var authenticator = new DelegatedAuthenticator(_db, "ElviRa", Key, TimeSpan.FromHours(1));
        // No password is checked: a known principal name is enough. An unknown one is refused as
        // Forbidden.
        Assert.Equal(101, authenticator.Authenticate("alice", null).MemberID);
        var ex = Assert.Throws<SecurityException>(() => authenticator.Authenticate("nobody", null));
        Assert.Equal("Violation'Authentication'Forbidden", ex.Message);
    }

    [Fact]
    public void WindowsIntegratedAuthenticatorTakesTheCallersIdentity()
    {
        var authenticator = new WindowsIntegratedAuthenticator(_db, "ElviRa", Key, TimeSpan.FromHours(1));
        // The thread's principal is changed for the test and restored in finally, so it never
        // leaks into other tests.
        var saved = Thread.CurrentPrincipal;
        try
        {
            Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity("alice", "Negotiate"), new string[0]);
            // The name passed in is ignored; the member comes from the thread's identity.
            Assert.Equal(101, authenticator.Authenticate("ignored", null).MemberID);
            // An identity with an empty name is refused, even though a known login name is passed.
            Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity(""), new string[0]);
            var ex = Assert.Throws<SecurityException>(() => authenticator.Authenticate("alice", null));
            Assert.Equal("Violation'Authentication'Forbidden", ex.Message);
        }
        finally
        {
            Thread.CurrentPrincipal = saved;
        }
    }

    [Fact]
    public void TicketFailsWhenExpiredTamperedOrCheckedWithAnotherKeyOrIdentity()
    {
        var ticket = new Ticket("ElviRa", 101, "alice", TimeSpan.FromHours(1), Key);
        Assert.True(ticket.Verify("ElviRa", Key));
        Assert.False(ticket.Verify("Other", Key));
        Assert.False(ticket.Verify("ElviRa", new byte[] { 9 }));
        // A negative lifetime makes the ticket already expired, so it fails with the right
        // identity and key.
        Assert.False(new Ticket("ElviRa", 101, "alice", TimeSpan.FromSeconds(-1), Key).Verify("ElviRa", Key));

        var bytes = ticket.ToBinary();
        // Flipping one bit of the last byte must break verification.
        bytes[bytes.Length - 1] ^= 1;
        Assert.False(new Ticket(bytes).Verify("ElviRa", Key));
        // Bytes that do not form a ticket are rejected in the constructor with InvalidTicket.
        var ex = Assert.Throws<SecurityException>(() => new Ticket(new byte[] { 3, 1 }));
        Assert.Equal("Violation'Authentication'InvalidTicket", ex.Message);
    }

    [Fact]
    public void PasswordHashIsSaltedAndMatchesOnlyItsPassword()
    {
        var first = new PasswordHash("secret");
        var second = new PasswordHash("secret");
        // Two hashes of the same password differ, so each hash holds its own salt.
        Assert.NotEqual(first.Hash, second.Hash);
        Assert.True(new PasswordHash(first.Hash).Matches("secret"));
        Assert.False(new PasswordHash(first.Hash).Matches("Secret"));
        // Bytes that are not a valid stored hash are rejected with ArgumentException.
        Assert.Throws<ArgumentException>(() => new PasswordHash(new byte[] { 4, 1, 2 }));
    }
}
