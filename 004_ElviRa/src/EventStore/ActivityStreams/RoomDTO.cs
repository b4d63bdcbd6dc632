/*
 * Maps a Room asset's ID, Schedule, Team and FilterByTeam attributes onto properties through the
 * AssetType and AttributeDefinition attribute markers.
 */
using ElviRa.Retrieval;

namespace ElviRa.EventStore.ActivityStreams {
    [AssetType("Room")]
    public class RoomDTO {
        [AttributeDefinition()]
        public string ID { get; set; }
        [AttributeDefinition("Schedule")]
        public string Schedule { get; set; }
        [AttributeDefinition("Team")]
        public Oid Team { get; set; }
        [AttributeDefinition("FilterByTeam")]
        public bool FilterByTeam { get; set; }
    }
}
