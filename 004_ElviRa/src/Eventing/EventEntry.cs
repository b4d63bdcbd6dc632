/*
 * Immutable record of one audited change: which asset changed, who caused it, which event
 * definition applies, the previous audit number and a UTC timestamp. The constructors reject null
 * references and non-UTC times. Equality looks only at the asset, the definition token and the
 * instigator.
 */
using System;
using ElviRa.Utility.Extensions;

namespace ElviRa.Eventing
{
    public sealed class EventEntry : IEventEntry
    {
        public Oid Instigator { get; private set; }
        public Oid AssetOid { get; private set; }
        public DateTime Created { get; private set; }

        /// <summary>
        /// These are public readonly fields rather than properties; DomainEvents and
        /// EventProcessingException read them directly.
        /// </summary>
        public readonly IEventDefinition EventDefinition;
        public readonly int PreviousAudit;

        public EventEntry(Oid assetOid, int previousAudit, Oid instigator, IEventDefinition eventDefinition, DateTime created)
        {
            if (assetOid == null)
            {
                throw new ArgumentNullException("assetOid");
            }
            if (instigator == null)
            {
                throw new ArgumentNullException("instigator");
            }
            if (eventDefinition == null)
            {
                throw new ArgumentNullException("eventDefinition");
            }
            // Every check runs before any field is assigned.
            created.MustBeUtc("created");
            AssetOid = assetOid;
            PreviousAudit = previousAudit;
            Instigator = instigator;
            EventDefinition = eventDefinition;
            Created = created;
        }

        /// <summary>
        /// Stamps the entry with the current UTC time, which satisfies the UTC check.
        /// </summary>
        public EventEntry(Oid assetOid, int previousAudit, Oid instigator, IEventDefinition eventDefinition)
            : this(assetOid, previousAudit, instigator, eventDefinition, DateTime.UtcNow)
        {
        }

        public override string ToString()
        {
            return AssetOid.Token + "," + Instigator.Token + "," + EventDefinition.Name;
        }

        /// <summary>
        /// Created and PreviousAudit are ignored, so two entries for the same asset, definition and
        /// instigator at different times compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            var other = obj as EventEntry;
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return AssetOid == other.AssetOid
                && EventDefinition.Token == other.EventDefinition.Token
                && Instigator == other.Instigator;
        }

        /// <summary>
        /// Built from the tokens of the same three members that Equals compares.
        /// </summary>
        public override int GetHashCode()
        {
            return HashCode.Hash(AssetOid.Token, EventDefinition.Token, Instigator.Token);
        }

        /// <summary>
        /// Casting to object avoids re-entering this operator. If either side is null,
        /// Object.Equals returns true only when both are null.
        /// </summary>
        public static bool operator ==(EventEntry a, EventEntry b)
        {
            if ((object)a == null || (object)b == null) return Object.Equals(a, b);
            return a.Equals(b);
        }

        public static bool operator !=(EventEntry a, EventEntry b)
        {
            return !(a == b);
        }
    }
}
