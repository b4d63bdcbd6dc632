using System;
using System.Security;

namespace ElviRa.Security {
    internal class BackdoorAuthenticator : IAuthenticator {
        public BackdoorAuthenticator(string identity, byte[] signingKey, TimeSpan ticketLifespan) {
            _identity = identity;
            _signingKey = signingKey;
            _ticketLifespan = ticketLifespan;
        }

        public string Identity {
            get { return _identity; }
        }

        public int ActiveCount {
            get { return 0; }
        }

        public Ticket Authenticate(string principal, object secret) {
            return new Ticket(_identity, 20, (string)new DB.Str(principal), _ticketLifespan, _signingKey);
        }

        public bool IsValid(Ticket ticket) {
            return ticket != null && ticket.Verify(_identity, _signingKey);
        }

        public void Validate(Ticket ticket) {
            if (!IsValid(ticket)) {
                throw new SecurityException("Violation'Authentication'InvalidTicket");
            }
        }

        public void InvalidateActiveUserCount() { }

        private readonly string _identity;
        private readonly byte[] _signingKey;
        private readonly TimeSpan _ticketLifespan;
    }
}
