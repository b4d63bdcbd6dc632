/*
 * Event arguments carrying the oid of a scope whose scheme changed.
 */
using System;

namespace ElviRa.Eventing
{
    public class ScopeEventArgs : EventArgs
    {
        public Oid ScopeOid { get; private set; }

        public ScopeEventArgs(Oid scopeOid)
        {
            ScopeOid = scopeOid;
        }
    }
}
