/*
 * Declares the contracts for domain events, member account checks and pending-member completion.
 * IDomainEvents turns published entries into typed events such as MemberChanged.
 * InvitedToSpaceEvent carries who invited whom into which asset, and when. The member tracker and
 * the pending-member service are both keyed by member identity, by ID or Oid string.
 */
using System;
using System.Collections.Generic;

namespace ElviRa.Eventing
{
    public interface IEventEntry
    {
        DateTime Created { get; }
    }

    /// <summary>
    /// Raises typed events for the event entries published to it.
    /// </summary>
    public interface IDomainEvents
    {
        event EventHandler<MemberEventArgs> MemberChanged;
        void Publish(IEventEntry entry);
    }

    /// <summary>
    /// Members invited into a space by another member.
    /// </summary>
    public class InvitedToSpaceEvent : IEventEntry
    {
        /// <summary>
        /// All four values are set only here and are read-only afterwards.
        /// </summary>
        public InvitedToSpaceEvent(Oid instigator, Oid assetOid, IEnumerable<Oid> invitedOids, DateTime created)
        {
            Instigator = instigator;
            AssetOid = assetOid;
            InvitedOids = invitedOids;
            Created = created;
        }

        public Oid Instigator { get; }
        public Oid AssetOid { get; }
        /// <summary>
        /// The sequence is stored as given, so it reflects any later changes to the caller's
        /// collection.
        /// </summary>
        public IEnumerable<Oid> InvitedOids { get; }
        public DateTime Created { get; }
    }
}

namespace ElviRa.Security
{
    public interface IMemberAccountTracker
    {
        bool IsLoginAllowed(int memberId);
        string DefaultRoleName(int memberId);
        string ProfileKey(int memberId);
    }
}

namespace ElviRa.UnauthenticatedServices
{
    public interface IPendingMemberService
    {
        Asset Get(string memberOid);
        void Complete(string memberOid, string username, string password, string name, string nickname, string phoneNumber);
    }
}
