using System.Collections.Generic;

namespace ElviRa.EventStore.ActivityStreams
{
    /// <summary>
    /// What an activity is about: an asset, by its token, type and display name.
    /// </summary>
    public interface IActivityObject
    {
        string id { get; set; }
        string assetType { get; set; }
        string displayName { get; set; }
    }

    /// <summary>
    /// A detail of an activity: the field or parent it concerns and how.
    /// </summary>
    public interface ITargetObject
    {
        string Name { get; set; }
        string Verb { get; set; }
        string Summary { get; set; }
    }

    public interface IActivityStreamService
    {
        void SaveActivities(string streamName, ICollection<Activity> evs);
        void SaveActivities(Dictionary<string, ICollection<Activity>> streams);
    }

    public enum Verb
    {
        Created,
        Updated,
        Added,
        Removed,
        Moved,
        Closed,
        Reopened,
        Deleted,
        Undeleted,
        Activated,
        Deactivated,
        Inactivated,
        Deprecated,
        Migrated,
        Transformed,
        Blocked,
        UnBlocked,
        Pinned,
        Unpinned
    }

    /// <summary>
    /// Which way from the anchor a page of activities is read.
    /// </summary>
    public enum DirectionFilter
    {
        Forward,
        Back
    }
}

namespace ElviRa.EventStore
{
    /// <summary>
    /// How a meta change altered an attribute.
    /// </summary>
    public enum ChangeVerb
    {
        Set,
        SetLongValue,
        Added,
        Removed
    }
}
