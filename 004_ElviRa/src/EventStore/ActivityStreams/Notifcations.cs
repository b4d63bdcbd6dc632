/*
 * Fans activities out to subscribers when the ActivityStreamSubscriptionNotifications license is
 * present. For each activity already in a StreamBatch, FetchSubscriptions reads the asset's Team,
 * Status, Owner, Owners and Scope.ParentMeAndUp values, where its type defines them. It then asks
 * the mapping layer for subscriptions whose event definition is one of the activity's derived
 * event names and whose filter terms are absent, are null, or match those values. Each matching
 * subscriber gets the activity added to its own subscription stream in the same batch, so it is
 * saved with the rest at commit.
 */
using System.Collections.Generic;
using System.Linq;
using ElviRa.Data;
using ElviRa.Licensing;
using ElviRa.Licensing.Managers;
using ElviRa.Meta;
using ElviRa.Retrieval;
using ElviRa.ServiceLocator;
using ElviRa.UnauthenticatedServices;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.ActivityStreams
{
    public class Notifcations
    {
        private readonly IMetaModel _meta;

        /// <summary>
        /// Resolved from the service locator on first use, then cached in a static field shared by
        /// all instances.
        /// </summary>
        private static IMappingBuilder MappingBuilder
        {
            get { return _mappingBuilder ?? (_mappingBuilder = Locator.Resolve<IMappingBuilder>()); }
        }

        private static IMappingBuilder _mappingBuilder;

        private static IDataStore DataStore
        {
            get { return _dataStore ?? (_dataStore = Locator.Resolve<IDataStore>()); }
        }

        /// <summary>
        /// Static, yet reassigned by every constructor call, so all instances use the services
        /// built by the most recent one.
        /// </summary>
        private static Services _services;
        private static IDataStore _dataStore;
        /// <summary>
        /// Read once in the constructor; a license change after construction is not seen by an
        /// existing instance.
        /// </summary>
        private bool _isEnabled;

        public Notifcations(IMetaModel meta)
        {
            _meta = meta;
            _services = new BackdoorServices(_meta, DataStore);
            _isEnabled = LicenseExtensions.IsLicensed("ActivityStreamSubscriptionNotifications", LicenseDimension.Named);
        }

        /// <summary>
        /// The stream name is the member's token with the moment dropped plus a fixed suffix; token
        /// T yields T:Subscriptions, so every moment of one member maps to the same stream.
        /// </summary>
        public static string GetSubscriptionStreamName(Oid member)
        {
            return member.Momentless.Token + ":Subscriptions";
        }

        public void Handle(StreamBatch batch)
        {
            // Unlicensed instances leave the batch untouched.
            if (!_isEnabled)
            {
                return;
            }
            // Activities returns a new list, so adding to the batch inside this loop does not
            // disturb the enumeration, and the subscription streams added here are not themselves
            // iterated.
            foreach (var ev in batch.Activities)
            {

                foreach (var subscriber in this.FetchSubscriptions(ev))
                {
                    batch.AddToStream(GetSubscriptionStreamName(Oid.FromToken(subscriber.Subscriber, _meta)), ev);
                }
            }
        }
        
        /// <summary>
        /// Builds the event definition names a subscription is matched on. Changed is always
        /// included and the verb adds more. For object type Story, an Updated activity with an
        /// Owners target of verb Added and a Status target yields Story.Changed, Story.OwnersAdded
        /// and Story.StatusChanged.
        /// </summary>
        private static IEnumerable<string> DetermineEventTypes(Activity ev)
        {
            var eventTypes = new List<EventType>{EventType.Changed};

            switch (ev.Body.verb)
            {
                case Verb.Created:
                    eventTypes.Add(EventType.Created);
                    break;
                case Verb.Updated:
                    // Owner-list targets are told apart by the verb string stored on the target,
                    // compared with the Verb enum names.
                    if (ev.Body.target.Any(x => x.Name == "Owners" && x.Verb == Verb.Added.ToString()))
                    {
                        eventTypes.Add(EventType.OwnersAdded);
                    }
                    if (ev.Body.target.Any(x => x.Name == "Owners" && x.Verb == Verb.Removed.ToString()))
                    {
                        eventTypes.Add(EventType.OwnersRemoved);
                    }
                    if (ev.Body.target.Any(x => x.Name == "Owner"))
                    {
                        eventTypes.Add(EventType.OwnerChanged);
                    }
                    if (ev.Body.target.Any(x => x.Name == "Team"))
                    {
                        eventTypes.Add(EventType.TeamChanged);
                    }
                    if (ev.Body.target.Any(x => x.Name == "Scheme"))
                    {
                        eventTypes.Add(EventType.SchemeChanged);
                    }
                    if (ev.Body.target.Any(x => x.Name == "Status"))
                    {
                        eventTypes.Add(EventType.StatusChanged);
                    }
                    break;
                case Verb.Deleted:
                    eventTypes.Add(EventType.DeleteExecuted);
                    break;
                case Verb.Reopened:
                    eventTypes.Add(EventType.ReactivateExecuted);
                    break;
                case Verb.Closed:
                    eventTypes.Add(EventType.InactivateExecuted);
                    break;
                // Deprecated, Migrated and Moved add nothing beyond Changed.
                case Verb.Deprecated:
                    break;
                case Verb.Migrated:
                    break;
                case Verb.Moved:
                    break;
            }

            return eventTypes.Select(x => ev.Body.@object.assetType + "." + x.ToString()).ToList();
        }

        /// <summary>
        /// Reads the asset named by the activity's object token, deleted assets included, and turns
        /// its attribute values into filter conditions on subscriptions.
        /// </summary>
        private IEnumerable<SubscriptionDTO> FetchSubscriptions(Activity ev)
        {
            var assetOid = Oid.FromToken(ev.Body.@object.id, _meta);
            var q = new Query2(assetOid) {ConsiderDeleted = true, ConsiderActivityStream = true};

            IAttributeDefinition teamAttr, statusAttr, ownersAttr, ownerAttr, scopeAttr;

            // Each attribute is selected only if the asset type defines it, and the matching flag
            // later decides whether a filter on it is added.
            var hasTeamAttr = assetOid.AssetType.TryGetAttributeDefinition("Team", out teamAttr);
            if (hasTeamAttr)
            {
                q.Selection.Add(teamAttr);
            }

            var hasStatusAttr = assetOid.AssetType.TryGetAttributeDefinition("Status", out statusAttr);
            if (hasStatusAttr)
            {
                q.Selection.Add(statusAttr);
            }

            var hasOwnersAttr = assetOid.AssetType.TryGetAttributeDefinition("Owners", out ownersAttr);
            if (hasOwnersAttr)
            {
                q.Selection.Add(ownersAttr);
            }

            var hasOwnerAttr = assetOid.AssetType.TryGetAttributeDefinition("Owner", out ownerAttr);

            if (hasOwnerAttr)
            {
                q.Selection.Add(ownerAttr);
            }

            var hasScopeAttr = assetOid.AssetType.TryGetAttributeDefinition("Scope.ParentMeAndUp", out scopeAttr);
            
            if (hasScopeAttr)
            {
                q.Selection.Add(scopeAttr);
            }

            // The first retrieved asset supplies every value compared below.
            var asset = _services.Retrieve(q).Assets[0];

            // Subscriptions are read as of the asset's moment and must list one of the derived
            // event names. The ID filter passes when a subscription has no ID term, a null one, or
            // one equal to the asset's momentless token.
            IMapping<SubscriptionDTO> mapping = MappingBuilder.For<SubscriptionDTO>().
                AsOf(assetOid.Moment).
                Where("EventDefinition", DetermineEventTypes(ev)).
                Where(f => f.Or().
                    WhereNotExists("FilterTerms[AttributeToken='ID']").
                    OrWhere("FilterTerms[AttributeToken='ID'].Value", DB.Null).
                    OrWhere("FilterTerms[AttributeToken='ID'].Value", assetOid.Momentless.Token));

            // Each attribute block below adds the same three-way test for its own filter term, so
            // a subscription with no term for an attribute is not excluded by that block.
            if (hasTeamAttr)
            {
                mapping = mapping.Where(f => f.Or().
                                                WhereNotExists("FilterTerms[AttributeToken='Team']").
                                                OrWhere("FilterTerms[AttributeToken='Team'].Value", DB.Null).
                                                OrWhere("FilterTerms[AttributeToken='Team'].Value", ((Oid)asset.GetAttributeValue("Team")).Momentless.Token));
            }

            if (hasStatusAttr)
            {
                mapping = mapping.Where(f => f.Or().
                                                WhereNotExists("FilterTerms[AttributeToken='Status']").
                                                OrWhere("FilterTerms[AttributeToken='Status'].Value", DB.Null).
                                                OrWhere("FilterTerms[AttributeToken='Status'].Value", ((Oid)asset.GetAttributeValue("Status")).Momentless.Token));
            }

            if (hasOwnerAttr)
            {
                mapping = mapping.Where(f => f.Or().
                                                WhereNotExists("FilterTerms[AttributeToken='Owner']").
                                                OrWhere("FilterTerms[AttributeToken='Owner'].Value", DB.Null).
                                                OrWhere("FilterTerms[AttributeToken='Owner'].Value", ((Oid)asset.GetAttributeValue("Owner")).Momentless.Token));
            }

            if (hasOwnersAttr)
            {
                // Multi-valued attributes are compared against the whole list of momentless tokens
                // rather than against one token.
                var owners = asset.GetAttributeValues("Owners").Cast<Oid>().Select(owner => owner.Momentless.Token).ToList();

                mapping = mapping.Where(f => f.Or().
                                                WhereNotExists("FilterTerms[AttributeToken='Owners']").
                                                OrWhere("FilterTerms[AttributeToken='Owners'].Value", DB.Null).
                                                OrWhere("FilterTerms[AttributeToken='Owners'].Value", owners));

            }

            if (hasScopeAttr)
            {
                // Values of Scope.ParentMeAndUp are stripped of moments the same way before
                // comparison.
                var scopes = asset.GetAttributeValues("Scope.ParentMeAndUp").Cast<Oid>().Select(scope => scope.Momentless.Token).ToList();

                mapping = mapping.Where(f => f.Or().
                                                WhereNotExists("FilterTerms[AttributeToken='Scope.ParentMeAndUp']").
                                                OrWhere("FilterTerms[AttributeToken='Scope.ParentMeAndUp'].Value", DB.Null).
                                                OrWhere("FilterTerms[AttributeToken='Scope.ParentMeAndUp'].Value", scopes));
            }

            return mapping.Retrieve();
        }

        /// <summary>
        /// Member names are appended verbatim after the asset type, so renaming one changes which
        /// stored event definitions match.
        /// </summary>
        enum EventType
        {
            Changed,
            Created,
            OwnersAdded,
            OwnersRemoved,
            StatusChanged,
            OwnerChanged,
            SchemeChanged,
            TeamChanged,
            DeleteExecuted,
            ReactivateExecuted,
            InactivateExecuted
        }
    }
}
