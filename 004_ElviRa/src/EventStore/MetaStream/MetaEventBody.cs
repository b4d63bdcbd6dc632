/*
 * The payload of a meta event: who made the change, which asset and asset type changed, the prior
 * asset reference, and the list of attribute changes. The Timestamp setter runs MustBeUtc on each
 * value before storing it.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using ElviRa.ServiceHost.Eventing;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.MetaStream {
    public class MetaEventBody {
        private DateTime _timestamp;
        public string Member { get; set; }
        public string EventType { get; set; }
        public string Asset { get; set; }
        public string AssetType { get; set; }
        public string PriorAsset { get; set; }
        public bool HasPrior { get; set; }
        public ICollection<MetaChange> Changes { get; set; }

        public DateTime Timestamp {
            get { return _timestamp; }
            set {
                value.MustBeUtc();
                _timestamp = value;
            }
        }
    }
}
