using System;
using System.Linq;
using ElviRa.EventStore.MetaStream;
using ElviRa.Meta;
using ElviRa.ServiceLocator;


namespace ElviRa.EventStore.ActivityStreams {
	public class AssetStateHandler : BaseHandler {

		private static MetaChange FindAssetStateChange(MetaEvent ev) {
			return ev.Body.Changes.FirstOrDefault(x => x.Name == "AssetState");
		}

		private static AssetState GetState(string stateValue) {
			AssetState result;
			// Try to interpret the value as an enum constant name.
			if(Enum.TryParse(stateValue, out result) && Enum.IsDefined(typeof(AssetState), result)) {
				return result;
			}
			// Assume the value is numeric, but be tolerant of unexpected values by returning Deleted for some kinds of errors.
			var stateCode = Convert.ToInt32(stateValue);
			if(stateCode >= 0 && stateCode < 64) {
				return AssetState.Future;
			}
			if(stateCode >= 64 && stateCode < 128) {
				return AssetState.Active;
			}
			if(stateCode >= 128 && stateCode < 192) {
				return AssetState.Closed;
			}
			if(stateCode >= 192 && stateCode < 254) {
				return AssetState.Dead;
			}
			if(stateCode >= 254 && stateCode < 255) {
				return AssetState.Deprecated;
			}
			return AssetState.Deleted;
		}

		public static void Handle(MetaEvent ev, int moment, StreamBatch batch) {
			if(ev.Body.EventType != "Changed") return;

			var change = FindAssetStateChange(ev);
			if(change == null) return;
			if(change.OldValue == null) return;

			var activity = CreateBaseActivity(ev);

			var metaModel = ServiceLocator.Locator.Resolve<IMetaModel>();
			var assetStateDef = metaModel.GetAttributeDefinition(ev.Body.AssetType + ".AssetState");
			var newState = (byte)(assetStateDef.Coerce(change.NewValue) ?? (byte)0);
			if(ev.Body.AssetType == "Story" && newState == 200) {
				activity.Body.verb = Verb.Transformed;
				activity.Body.summary = string.Format("{0} {1} {2} '{3}' into a template.", activity.Body.actor.displayName, activity.Body.verb, ev.Body.AssetType, activity.Body.@object.displayName);
			}
			else if(ev.Body.AssetType == "Defect" && newState == 200) {
				activity.Body.verb = Verb.Transformed;
				activity.Body.summary = string.Format("{0} {1} {2} '{3}' into a template.", activity.Body.actor.displayName, activity.Body.verb, ev.Body.AssetType, activity.Body.@object.displayName);
			}
			else {
				var newValue = GetState(change.NewValue);
				var oldValue = GetState(change.OldValue);

				if(newValue == AssetState.Active) {
					if(oldValue == AssetState.Closed) {
						activity.Body.verb = Verb.Reopened;
					}
					else if(oldValue == AssetState.Deleted) {
						activity.Body.verb = Verb.Undeleted;
					}
					else {
						activity.Body.verb = Verb.Activated;
					}
				}
				else {
					switch(newValue) {
						case AssetState.Closed:
							activity.Body.verb = ev.Body.AssetType == "Member" ? Verb.Inactivated : Verb.Closed;
							break;
						case AssetState.Deprecated:
							activity.Body.verb = Verb.Deprecated;
							break;
						case AssetState.Deleted:
							activity.Body.verb = Verb.Deleted;
							break;
						default:
							if(newValue == AssetState.Dead && ev.Body.AssetType == "Member") {
								activity.Body.verb = Verb.Activated;
							}
							else {
								activity.Body.verb = Verb.Deactivated;
							}
							break;
					}
				}
				activity.Body.summary = string.Format("{0} {1} {2} '{3}'.", activity.Body.actor.displayName, activity.Body.verb, ev.Body.AssetType, activity.Body.@object.displayName);
			}

			// add to Asset stream
			batch.AddToStream(ev.Body.Asset, activity);
			// add to Member who made the change if they are NOT the Asset
			if(MomentlessOid(ev.Body.Asset) != MomentlessOid(ev.Body.Member)) {
				batch.AddToStream(ev.Body.Member, activity);
			}

			// add to All streams for any direct relations
			StreamForAllRelations(ev.Body.Asset, moment, activity, batch);

			// add to all streams of rooms an asset is subscribed to
			StreamForAllRooms(ev.Body.Asset, moment, activity, batch);

			// remove the AssetState change. Clients do not want to see this change
			ev.Body.Changes.Remove(change);

			// Streaming any changes into the stream of the items of Defects and Tasks, which are blocked by us
			StreamForBlockedItems(activity, moment, batch);
		}
	}
}
