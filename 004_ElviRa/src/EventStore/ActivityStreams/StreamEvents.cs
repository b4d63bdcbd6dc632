/*
 * Defines the activity record written to activity streams and the shapes it carries. An Activity
 * wraps an ActivityBody that names the acting member, the verb, the object acted on and a list of
 * targets. The object and the targets are typed by interface, so the KnownType list names the
 * concrete types the data-contract serializer may meet in them. The DTO classes map their
 * properties to asset attributes through attribute paths, with the Oid-marked property holding the
 * token.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using ElviRa.Retrieval;
using System;

namespace ElviRa.EventStore.ActivityStreams
{
    public class Activity : EventBase<ActivityBody>
    {
        public const int Version = 1;

        public Activity()
        {
            // Body is created here, so handlers can fill its fields and target list without null
            // checks.
            Body = new ActivityBody();
        }
    }

    [KnownType(typeof(AssetDTO))]
    [KnownType(typeof(MemberDTO))]
    [KnownType(typeof(WorkItemDTO))]
    [KnownType(typeof(Change))]
    [KnownType(typeof(Parent))]
    [KnownType(typeof(Dictionary<string, string>))]
    [KnownType(typeof(TerseChange))]
    [KnownType(typeof(Guid))]
    [KnownType(typeof(GenericDTO))]
    [KnownType(typeof(LinkDTO))]
    
    public class ActivityBody
    {
        public MemberDTO actor;
        public Verb verb;
        public IActivityObject @object;
        /// <summary>
        /// Initialized inline so targets can be added at once; MoveHandler adds Parent entries with
        /// verbs To and From, and Notifcations reads Owners targets by name and verb.
        /// </summary>
        public List<ITargetObject> target = new List<ITargetObject>();
        public DateTime time;
        public string summary;
        public object provider;
        public Guid id;
    }
    
    [AssetType("Member")]
    public class MemberDTO : IActivityObject
    {
        [Oid]
        public string id { get; set; }

        [AttributeDefinition("AssetType")]
        public string assetType { get; set; }

        [AttributeDefinition("Name")]
        public string displayName { get; set; }

        [AttributeDefinition("Username")]
        public string username { get; set; }

        [AttributeDefinition("Email")]
        public string email { get; set; }

        /// <summary>
        /// Attribute paths may cross relations; avatar holds the value at Avatar.ID, not the avatar
        /// asset.
        /// </summary>
        [AttributeDefinition("Avatar.ID")]
        public string avatar { get; set; }
    }

    [AssetType("BaseAsset")]
    public class AssetDTO : IActivityObject
    {
        [Oid]
        public string id { get; set; }

        [AttributeDefinition("AssetType")]
        public string assetType { get; set; }

        [AttributeDefinition("Name")]
        public string displayName { get; set; }

        [AttributeDefinition("AssetState")]
        public string assetState { get; set; }
    }

    [AssetType("Workitem")]
    public class WorkItemDTO : IActivityObject
    {
        [Oid]
        public string id { get; set; }

        [AttributeDefinition("AssetType")]
        public string assetType { get; set; }

        [AttributeDefinition("Name")]
        public string displayName { get; set; }

        [AttributeDefinition("Number")]
        public string number{ get; set; }

        [AttributeDefinition("AssetState")]
        public string assetState { get; set; }

        [AttributeDefinition("Scope")]
        public string scope { get; set; }

        /// <summary>
        /// Reads the color name through the work item's Epic and that Epic's Category.
        /// </summary>
        [AttributeDefinition("Epic.Category.ColorName")]
        public string colorName { get; set; }

        [AttributeDefinition("Team")]
        public string team { get; set; }
    }

    /// <summary>
    /// Carries no AssetType attribute, unlike the DTOs above.
    /// </summary>
    public class LinkDTO : IActivityObject
    {
        [Oid]
        public string id { get; set; }

        [AttributeDefinition("AssetType")]
        public string assetType { get; set; }

        [AttributeDefinition("Name")]
        public string displayName { get; set; }

        [AttributeDefinition("URL")]
        public string url { get; set; }
    }

    public class GenericDTO : IActivityObject
    {
        [Oid]
        public string id { get; set; }

        [AttributeDefinition("AssetType")]
        public string assetType { get; set; }

        [AttributeDefinition("Name")]
        public string displayName { get; set; }
    
    }

    /// <summary>
    /// Carries both values of a changed attribute; TerseChange below has the same name, verb and
    /// summary without them.
    /// </summary>
    public class Change : ITargetObject
    {
        public string Name { get; set; }

        public object NewValue { get; set; }

        public object OldValue { get; set; }

        public string Verb { get; set; }

        public string Summary { get; set; }
    }

    public class TerseChange : ITargetObject
    {
        public string Name { get; set; }

        public string Verb { get; set; }

        public string Summary { get; set; }
    }

    /// <summary>
    /// Used for container targets; in MoveHandler, Value holds the container as an activity object
    /// and Name is its display name.
    /// </summary>
    public class Parent : ITargetObject
    {
        public string Name { get; set; }

        public string Verb { get; set; }

        public string Summary { get; set; }

        public IActivityObject Value { get; set; }
    }
}
