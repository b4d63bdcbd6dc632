/*
 * One attribute change inside a meta event: the attribute name, the kind of change, serialized and
 * display forms of the new and old values, and flags for a moment-only change and for an Oid-typed
 * value.
 */
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.MetaStream {
    public class MetaChange {
        public string Name { get; set; }
        public ChangeVerb Change { get; set; }
        public string NewValue { get; set; }
        public string NewDisplayValue { get; set; }
        public string OldValue { get; set; }
        public string OldDisplayValue { get; set; }
        public bool MomentChange { get; set; }
        public bool IsOid { get; set; }
    }
}
