using System;
using System.Data;
using System.Security;
using ElviRa.Data;
using ElviRa.Licensing;
using ElviRa.Relational;
using ElviRa.Utility;

namespace ElviRa.Security {
    public class RelationalAuthenticator : IAuthenticator {
        private struct LoginInfo {
            public int? ID;
            public byte[] PasswordHash;
            public int ActiveUserCount;
        }

        protected readonly ILocatorFor<IDataStore> DataStoreLocator;
        private readonly int AdminID = 20;
        private readonly string _identity;
        private readonly byte[] _signingkey;
        private readonly TimeSpan _ticketlifespan;
        private int _lastknownactivecount;

        public RelationalAuthenticator(ILocatorFor<IDataStore> dataStoreLocator, string identity, byte[] signingkey, TimeSpan ticketlifespan) {
            DataStoreLocator = dataStoreLocator;
            _identity = identity;
            _signingkey = signingkey;
            _ticketlifespan = ticketlifespan;
            _lastknownactivecount = int.MinValue;
        }

        public string Identity {
            get { return _identity; }
        }

        private LoginInfo GetLoginInfo(string username) {
            Batch batch = new Batch();
            Variable username_var = batch.InputParameter("username", DbType.StringFixedLength, username);
            Variable phash_var = batch.OutputParameter("passwordhash", DbType.Binary);
            Variable memberid_var = batch.OutputParameter("memberid", DbType.Int32);
            Variable activecount_var = EnlistActiveCount(batch);

            SimpleSelectStatement select = new SimpleSelectStatement();
            FromClause fromLogin = select.From("Login", "L");
            select.Assign(phash_var, fromLogin["PasswordHash"]);
            select.Assign(memberid_var, fromLogin["ID"]);
            fromLogin.OnFieldEqual("Username", username_var);
            fromLogin.OnFieldEqual("IsLoginDisabled", Expression.Zero());
            batch.Statements.Add(select);

            DataStoreLocator.Resolve().Execute(batch);

            LoginInfo info = new LoginInfo();
            info.ID = memberid_var.Value as int?;
            info.PasswordHash = phash_var.Value as byte[];
            info.ActiveUserCount = (int)activecount_var.Value;
            return info;
        }

        private int AttemptAuthentication(string username, string password) {
            LoginInfo info = GetLoginInfo(username);
            UpdateActiveCount(info.ActiveUserCount);

            if (!info.ID.HasValue) {
                throw new SecurityException("Violation'Authentication'InvalidLogin");
            }

            if (!PasswordMatches(password, info.PasswordHash)) {
                throw new SecurityException("Violation'Authentication'WrongPassword");
            }

            return info.ID.Value;
        }

        protected virtual bool PasswordMatches(string password, byte[] storedhash) {
            if (password != null && storedhash == null) {
                return false;
            }
            PasswordHash phash = new PasswordHash(storedhash);
            return phash.Matches(password);
        }

        public int ActiveCount {
            get {
                if (_lastknownactivecount < 0) {
                    // ignore exceptions (may throw if ElviRa not installed yet)
                    try {
                        Batch batch = new Batch();
                        Variable count = EnlistActiveCount(batch);
                        DataStoreLocator.Resolve().Execute(batch);
                        UpdateActiveCount((int) count.Value);
                    }
                    catch {}
                }
                return _lastknownactivecount < 0 ? 0 : _lastknownactivecount;
            }
        }

        protected Variable EnlistActiveCount(Batch batch) {
            SimpleSelectStatement select = new SimpleSelectStatement();
            batch.Statements.Add(select);
            FromClause fromMember = select.From("Member_Now", "MN");
            fromMember.OnFieldEqual("UsesLicense", true);
            Variable count = batch.OutputParameter("activecount", DbType.Int32);
            select.Assign(count, Expression.Count());
            return count;
        }

        protected void UpdateActiveCount(int count) {
            _lastknownactivecount = count;
        }

        protected virtual string EffectiveUsername(string principal) { return (string)new DB.Str(principal); }
        protected virtual string FailedToAuthenticateMessage { get { return "Violation'Authentication'InvalidLogin"; } }

        public Ticket Authenticate(string principal, object secret) {
            string username;
            int memberid;
            try {
                username = EffectiveUsername(principal);
                memberid = AttemptAuthentication(username, (string)new DB.Str(secret));
            }
            catch (SecurityException) {
                throw new SecurityException(FailedToAuthenticateMessage);
            }

            if((ActiveCount > LicensingSettings.Current.MaxAllowedActiveUsers) && (memberid != AdminID))
                throw new LicensingUserLimitExceededException();

            return new Ticket(_identity, memberid, username, _ticketlifespan, _signingkey);
        }

        public bool IsValid(Ticket ticket) { return ticket != null && ticket.Verify(_identity, _signingkey) && ((ActiveCount <= LicensingSettings.Current.MaxAllowedActiveUsers) || (ticket.MemberID == AdminID)); }
        public void Validate(Ticket ticket) {
            if (!IsValid(ticket)) {
                throw new SecurityException("Violation'Authentication'InvalidTicket");
            }
        }

        public void InvalidateActiveUserCount() {
            _lastknownactivecount = int.MinValue;
        }
    }
}
