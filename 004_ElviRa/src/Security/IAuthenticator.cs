namespace ElviRa.Security {
    /// <summary>
    /// Issues signed tickets for a principal and checks them.
    /// </summary>
    public interface IAuthenticator {
        string Identity { get; }
        int ActiveCount { get; }
        Ticket Authenticate(string principal, object secret);
        bool IsValid(Ticket ticket);
        void Validate(Ticket ticket);
        void InvalidateActiveUserCount();
    }

    public interface IAppSigningKey {
        byte[] AppSigningKey { get; }
    }
}
