/*
 * Immutable event arguments for an added attribute: who added it, which asset received it, which
 * attribute definition was added, and when. All values are set once in the constructor without
 * validation.
 */
using System;

namespace ElviRa.Eventing
{
    public class AttributeAddedEventArgs : EventArgs
    {
        public Oid MemberOid { get; private set; }
        public Oid AssetOid { get; private set; }
        public IAttributeDefinition RelevantAttribute { get; private set; }
        public DateTime When { get; private set; }

        public AttributeAddedEventArgs(Oid memberOid, Oid assetOid, IAttributeDefinition relevantAttribute, DateTime when)
        {
            MemberOid = memberOid;
            AssetOid = assetOid;
            RelevantAttribute = relevantAttribute;
            When = when;
        }
    }
}
