/*
 * Turns stored audit entries into typed .NET events that other parts of the program subscribe to.
 * Publish sorts each entry by its runtime type. An EventEntry goes through a chain of independent
 * predicates, each testing the event definition type and the asset type, and an
 * InvitedToSpaceEvent raises InvitedToSpace. Every raise receives the same exception list, and
 * anything left in it after dispatch is rethrown together as a MultiException. Asset types are
 * resolved by name once, in the constructor, and compared with == afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Data;
using ElviRa.Extensions;
using ElviRa.Meta;
using ElviRa.Meta.EventDefinitions;
using ElviRa.UnauthenticatedServices;

namespace ElviRa.Eventing
{
    public class DomainEvents : IDomainEvents
    {
        /// <summary>
        /// An entry may raise several of these events in one Publish call, and DataChanged is
        /// always raised first for an EventEntry.
        /// </summary>
        public event EventHandler<ScopeEventArgs> ScopeChangedScheme;
        public event EventHandler<MemberEventArgs> MemberChanged;
        public event EventHandler<ExpressionEventArgs> ExpressionChanged;
        public event EventHandler<AttributeAddedEventArgs> AttributeAdded;
        public event EventHandler<AssetChangedEventArgs> AssetChanged;
        public event EventHandler<CustomFieldChangedEventArgs> CustomFieldChanged;
        public event EventHandler<DataChangedEventArgs> DataChanged;
        public event EventHandler<InvitedToSpaceEventArgs> InvitedToSpace;
        public event EventHandler<DataChangedEventArgs> CommunityChanged;
        public event EventHandler<DataChangedEventArgs> TopicChanged;
        public event EventHandler<DataChangedEventArgs> AttachmentChanged;
        public event EventHandler<DataChangedEventArgs> EpicCreated;

        private readonly IMetaModel _meta;
        private readonly IDataStore _data;
        /// <summary>
        /// These are looked up once by name and reused by every predicate below.
        /// </summary>
        private readonly IAssetType _scopeType;
        private readonly IAssetType _memberType;
        private readonly IAssetType _expressionType;
        private readonly IAssetType _communityType;
        private readonly IAssetType _topicType;
        private readonly IAssetType _attachmentType;
        private readonly IAssetType _simpleAttributeDefinitionType;
        private readonly IAssetType _oneToManyRelationDefinitionType;
        private readonly IAssetType _epicType;

        public DomainEvents(IMetaModel meta, IDataStore data)
        {
            _meta = meta;
            _data = data;
            _scopeType = _meta.GetAssetType("Scope");
            _memberType = _meta.GetAssetType("Member");
            _expressionType = _meta.GetAssetType("Expression");
            _communityType = _meta.GetAssetType("Community");
            _topicType = _meta.GetAssetType("Topic");
            _attachmentType = _meta.GetAssetType("Attachment");
            _simpleAttributeDefinitionType = _meta.GetAssetType("SimpleAttributeDefinition");
            _oneToManyRelationDefinitionType = _meta.GetAssetType("OneToManyRelationDefinition");
            _epicType = _meta.GetAssetType("Epic");
        }

        /// <summary>
        /// Both type tests run independently, and an entry of neither kind raises nothing and
        /// returns normally. The caught list is inspected only after all dispatching has finished.
        /// </summary>
        public void Publish(IEventEntry entry)
        {
            var caught = new List<Exception>();
            var metaEvent = entry as EventEntry;
            if (metaEvent != null)
            {
                PublishMetaEvents(metaEvent, caught);
            }

            var spaceEvent = entry as InvitedToSpaceEvent;
            if (spaceEvent != null)
            {
                PublishInvitedToSpaceEvent(spaceEvent, caught);
            }

            // An empty list means every raise completed. Otherwise, all collected exceptions leave
            // together in one MultiException.
            if (caught.Any())
            {
                throw new MultiException(caught.ToArray());
            }
        }

        private void PublishInvitedToSpaceEvent(InvitedToSpaceEvent spaceEvent, List<Exception> caught)
        {
            InvitedToSpace.SafelyInvoke(this, new InvitedToSpaceEventArgs(spaceEvent.Instigator, spaceEvent.AssetOid, spaceEvent.InvitedOids, spaceEvent.Created), caught);
        }

        /// <summary>
        /// The checks that follow are not exclusive. For example, an AssetChanged entry on a Member
        /// asset raises DataChanged, AssetChanged and MemberChanged. An AssetChanged entry on a
        /// SimpleAttributeDefinition raises DataChanged, AssetChanged and CustomFieldChanged.
        /// </summary>
        private void PublishMetaEvents(EventEntry metaEvent, List<Exception> caught)
        {
            OnDataChanged(metaEvent, caught);

            if (IsAttributeAdded(metaEvent))
            {
                // This cast relies on every AttributeAdded definition being an
                // AttributeAddedEventDefinition, which IsAttributeAdded has just tested by type.
                OnAttributeAdded(metaEvent.Instigator, metaEvent.AssetOid, ((AttributeAddedEventDefinition)metaEvent.EventDefinition).RelevantAttribute, metaEvent.Created, caught);
            }

            if (IsAssetChanged(metaEvent))
            {
                OnAssetChanged(metaEvent.Instigator, metaEvent.AssetOid, metaEvent.Created, caught);
            }

            // The asset types are passed in rather than read from fields because this predicate is
            // static.
            if (IsCustomFieldChanged(metaEvent, _simpleAttributeDefinitionType, _oneToManyRelationDefinitionType))
            {
                OnCustomFieldChanged(metaEvent, caught);
            }

            if (IsScopeChangedScheme(metaEvent))
            {
                OnScopeChangedScheme(metaEvent.AssetOid, caught);
            }

            if (IsMemberChanged(metaEvent))
            {
                OnMemberChanged(metaEvent.AssetOid, caught);
            }

            if (IsExpressionChanged(metaEvent))
            {
                OnExpressionChanged(metaEvent, caught);
            }

            if (IsCommunityChanged(metaEvent))
            {
                OnCommunityChanged(metaEvent, caught);
            }

            if (IsTopicChanged(metaEvent))
            {
                OnTopicChanged(metaEvent, caught);
            }

            if (IsAttachmentChanged(metaEvent))
            {
                OnAttachmentChanged(metaEvent, caught);
            }

            if (IsEpicCreated(metaEvent))
            {
                OnEpicCreated(metaEvent, caught);
            }
        }

        private static bool IsAttributeAdded(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AttributeAdded;
        }

        private static bool IsAssetChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged;
        }

        /// <summary>
        /// Returns true only for AssetChanged entries on a SimpleAttributeDefinition or
        /// OneToManyRelationDefinition asset.
        /// </summary>
        private static bool IsCustomFieldChanged(EventEntry entry, IAssetType simpleAttributeDefinitionType, IAssetType oneToManyRelationDefinitionType)
        {
            var assetType = entry.AssetOid.AssetType;
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged
                   && (assetType == simpleAttributeDefinitionType || assetType == oneToManyRelationDefinitionType);
        }

        /// <summary>
        /// Handlers receive no details of the change, because the arguments object carries none.
        /// </summary>
        private void OnAssetChanged(Oid who, Oid what, DateTime when, List<Exception> caught)
        {
            AssetChanged.SafelyInvoke(this, new AssetChangedEventArgs(), caught);
        }

        private void OnCustomFieldChanged(EventEntry entry, List<Exception> caught)
        {
            CustomFieldChanged.SafelyInvoke(this, new CustomFieldChangedEventArgs { AssetOid = entry.AssetOid }, caught);
        }

        private void OnAttributeAdded(Oid who, Oid whatOid, IAttributeDefinition whatAttribute, DateTime when, List<Exception> caught)
        {
            AttributeAdded.SafelyInvoke(this, new AttributeAddedEventArgs(who, whatOid, whatAttribute, when), caught);
        }

        /// <summary>
        /// Only an AttributeChanged entry on a Scope asset qualifies, and only when the changed
        /// attribute is Scope.Scheme. That definition is looked up from the meta model on each call
        /// rather than cached.
        /// </summary>
        private bool IsScopeChangedScheme(EventEntry entry)
        {
            if (entry.EventDefinition.Type == EventDefinitionType.AttributeChanged && entry.AssetOid.AssetType == _scopeType)
            {
                var attributeChangedDefinition = entry.EventDefinition as AttributeChangedEventDefinition;
                return attributeChangedDefinition.RelevantAttribute == _meta.GetAttributeDefinition("Scope.Scheme");
            }
            return false;
        }

        private void OnScopeChangedScheme(Oid assetOid, IList<Exception> caught)
        {
            ScopeChangedScheme.SafelyInvoke(this, new ScopeEventArgs(assetOid), caught);
        }

        /// <summary>
        /// Any AssetChanged entry on a Member asset counts, whatever changed in it.
        /// </summary>
        private bool IsMemberChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged && entry.AssetOid.AssetType == _memberType;
        }

        private void OnMemberChanged(Oid assetOid, IList<Exception> caught)
        {
            MemberChanged.SafelyInvoke(this, new MemberEventArgs(assetOid), caught);
        }

        private bool IsExpressionChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged && entry.AssetOid.AssetType == _expressionType;
        }

        /// <summary>
        /// A new BackdoorServices built from the same meta model and data store is created for each
        /// event and handed to ExpressionChanged handlers along with the expression oid.
        /// </summary>
        private void OnExpressionChanged(EventEntry entry, IList<Exception> caught)
        {
            IServices services = new BackdoorServices(_meta, _data);
            ExpressionChanged.SafelyInvoke(this, new ExpressionEventArgs(entry.AssetOid, services), caught);
        }

        /// <summary>
        /// Unlike the Topic and Attachment checks, this one reacts to AttributeChanged entries, not
        /// AssetChanged ones.
        /// </summary>
        private bool IsCommunityChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AttributeChanged && entry.AssetOid.AssetType == _communityType;
        }

        /// <summary>
        /// The Community, Topic, Attachment and Epic events all reuse DataChangedEventArgs, so
        /// their handlers get the whole entry.
        /// </summary>
        private void OnCommunityChanged(EventEntry entry, IList<Exception> caught)
        {
            CommunityChanged.SafelyInvoke(this, new DataChangedEventArgs(entry), caught);
        }

        private bool IsTopicChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged && entry.AssetOid.AssetType == _topicType;
        }

        private void OnTopicChanged(EventEntry entry, IList<Exception> caught)
        {
            TopicChanged.SafelyInvoke(this, new DataChangedEventArgs(entry), caught);
        }

        private bool IsAttachmentChanged(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetChanged && entry.AssetOid.AssetType == _attachmentType;
        }

        private void OnAttachmentChanged(EventEntry entry, IList<Exception> caught)
        {
            AttachmentChanged.SafelyInvoke(this, new DataChangedEventArgs(entry), caught);
        }

        private void OnDataChanged(EventEntry entry, List<Exception> caught)
        {
            DataChanged.SafelyInvoke(this, new DataChangedEventArgs(entry), caught);
        }

        /// <summary>
        /// Fires only when an Epic asset is created. Later changes to an Epic raise DataChanged,
        /// and AssetChanged where that applies, but not EpicCreated.
        /// </summary>
        private bool IsEpicCreated(EventEntry entry)
        {
            return entry.EventDefinition.Type == EventDefinitionType.AssetCreated && entry.AssetOid.AssetType == _epicType;
        }

        private void OnEpicCreated(EventEntry entry, List<Exception> caught)
        {
            EpicCreated.SafelyInvoke(this, new DataChangedEventArgs(entry), caught);
        }
    }
}
