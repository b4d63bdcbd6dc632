/*
 * Builds a Created or Updated activity from an asset event, with one target per non-moment change,
 * and sends it to the streams of the asset, the actor, related assets, rooms and, for issues,
 * blocked items. Events that yield no targets are dropped.
 */
using System;
using System.Linq;
using ElviRa.EventStore.MetaStream;
using ElviRa.Meta;
using ElviRa.Retrieval;

namespace ElviRa.EventStore.ActivityStreams {
	internal class CreateOrUpdateHandler : BaseHandler {
		/// <summary>
		/// For example, a Set of Status to Done reads "Status was Set to 'Done'" and an Added of X
		/// to Owners reads "Added X to Owners"; long values are summarised without their text.
		/// </summary>
		private static string FormatChangeSummary(string name, ChangeVerb change, string newValue) {
			switch(change) {
				case ChangeVerb.Set:
					return String.Format("{0} was {1} to '{2}'", name, change, newValue);
				case ChangeVerb.Added:
					return String.Format("{1} {2} to {0}", name, change, newValue);
				case ChangeVerb.Removed:
					return String.Format("{1} {2} from {0}", name, change, newValue);
				case ChangeVerb.SetLongValue:
					return String.Format("{0} was {1} to a new value", name, ChangeVerb.Set);
				default:
					return String.Format("{0}: {1} {2}", name, change, newValue);
			}
		}

		/// <summary>
		/// Null and the null-oid string map to null so callers fall back to the display value.
		/// </summary>
		private static object GetAsObject(string source) {
			if(source == null || source == Oid.Null.ToString()) {
				return null;
			}
			return GetActivityObject(source);
		}

		public static void Handle(MetaEvent source, int moment, StreamBatch batch) {
			// && binds tighter than ||, so Concept events are always skipped, while Topic events
			// are skipped only when a change is named Rooms.
			if(source.Body.AssetType == "Concept" || source.Body.AssetType == "Topic" && source.Body.Changes.Any(c => c.Name == "Rooms")) {
				return;
			}
			var activity = CreateBaseActivity(source);
			var targets = activity.Body.target;
			activity.Body.verb = source.Body.HasPrior ? Verb.Updated : Verb.Created;
			activity.Body.summary = String.Format("{0} {1} {2} '{3}'",
													activity.Body.actor.displayName,
													activity.Body.verb,
													source.Body.AssetType,
													activity.Body.@object.displayName);
			foreach(var change in source.Body.Changes) {
				if(change.MomentChange) {
					continue;
				}
				var changeAssetType = MetaModel.GetAssetType(activity.Body.@object.assetType);
				// The attribute type is looked up on the object's asset type; long text becomes a
				// terse target without old or new values, and Concepts relation changes are left
				// out.
				var attributeType = changeAssetType.GetAttributeDefinition(change.Name).AttributeType;
				if(attributeType == AttributeType.LongText) {
					targets.Add(new TerseChange {
						Name = change.Name,
						Verb = ChangeVerb.SetLongValue.ToString(),
						Summary = FormatChangeSummary(change.Name, ChangeVerb.SetLongValue, change.NewDisplayValue)
					});
					continue;
				}

				if(attributeType == AttributeType.Relation && change.Name == "Concepts") {
					continue;
				}

				targets.Add(new Change {
					Name = change.Name,
					NewValue = (change.IsOid ? (GetAsObject(change.NewValue) ?? change.NewDisplayValue) : change.NewDisplayValue),
					OldValue = (change.IsOid ? (GetAsObject(change.OldValue) ?? change.OldDisplayValue) : change.OldDisplayValue),
					Verb = change.Change.ToString(),
					Summary = FormatChangeSummary(change.Name, change.Change, change.NewDisplayValue)
				});
			}
			if(targets.Count == 0) {
				return;
			}
			batch.AddToStream(source.Body.Asset, activity);
			// Comparing momentless tokens keeps the activity from being added twice when the
			// changed asset is the acting member itself.
			if(MomentlessOid(source.Body.Asset) != MomentlessOid(source.Body.Member)) {
				batch.AddToStream(source.Body.Member, activity);
			}
			StreamForAllRelations(source.Body.Asset, moment, activity, batch);
			StreamForAllRooms(source.Body.Asset, moment, activity, batch);
			StreamForBlockedItems(activity, moment, batch);
		}
	}
}
