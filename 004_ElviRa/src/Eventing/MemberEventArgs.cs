/*
 * Event arguments carrying the oid of a member asset that changed.
 */
using System;

namespace ElviRa.Eventing
{
    public class MemberEventArgs : EventArgs
    {
        public Oid MemberOid { get; private set; }

        public MemberEventArgs(Oid memberOid)
        {
            MemberOid = memberOid;
        }
    }
}
