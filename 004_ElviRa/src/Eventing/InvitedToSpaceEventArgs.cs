/*
 * Immutable event arguments for a space invitation: who sent it, which space it is for, who was
 * invited and when. The invited sequence is stored as passed, without copying or null checks.
 */
using System;
using System.Collections.Generic;

namespace ElviRa.Eventing
{
    public class InvitedToSpaceEventArgs : EventArgs
    {
        public Oid Inviter { get; private set; }
        public Oid Space { get; private set; }
        public IEnumerable<Oid> Invited { get; private set; }
        public DateTime Created { get; private set; }

        public InvitedToSpaceEventArgs(Oid inviter, Oid space, IEnumerable<Oid> invited, DateTime created)
        {
            Inviter = inviter;
            Space = space;
            Invited = invited;
            Created = created;
        }
    }
}
