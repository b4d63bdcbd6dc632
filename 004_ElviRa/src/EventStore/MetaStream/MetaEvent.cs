/*
 * An event whose body is a MetaEventBody. The parameterless constructor starts with an empty body,
 * and the JSON serializer skips StreamRevision.
 */
using Newtonsoft.Json;
using ElviRa.Eventing;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.MetaStream {
    public class MetaEvent : EventBase<MetaEventBody> {
        public const int Version = 1;

        public MetaEvent() {
            Body = new MetaEventBody();
        }

        public MetaEvent(MetaEventBody body) {
            Body = body;
        }

        [JsonIgnore]
        public int StreamRevision { get; set; }
    }
}
