/*
 * Shared helpers for activity-stream handlers: they turn a MetaEvent into an Activity and work out
 * which streams should receive it. CreateBaseActivity fills actor, time, provider and object
 * through RetrieveActivityObject, which maps an oid to a DTO by asset type and falls back to
 * '[missing]' placeholders. GetRelatedAssets and GetRelatedRooms query, as of a moment, the assets
 * linked to an asset and the rooms that show it. The StreamFor methods add an activity to each of
 * those streams in a StreamBatch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.EventStore.MetaStream;
using ElviRa.Meta;
using ElviRa.Retrieval;
using ElviRa.ServiceLocator;

namespace ElviRa.EventStore.ActivityStreams {
	public abstract class BaseHandler {

		/// <summary>
		/// Cached service instances; each stays null until its property below first resolves it
		/// through the locator, after which every handler subclass shares the same instance.
		/// </summary>
		private static IMetaModel _metaModel;
		private static IRetrieveData _dataRetriever;
		private static IMappingBuilder _mappingBuilder;

		protected static IMetaModel MetaModel { get { return _metaModel ?? (_metaModel = Locator.Resolve<IMetaModel>()); } }
		private static IRetrieveData DataRetriever { get { return _dataRetriever ?? (_dataRetriever = Locator.Resolve<IRetrieveData>()); } }
		private static IMappingBuilder MappingBuilder { get { return _mappingBuilder ?? (_mappingBuilder = Locator.Resolve<IMappingBuilder>()); } }

		/// <summary>
		/// Parses the token and drops its moment, so two tokens for the same asset at different
		/// moments yield the same string.
		/// </summary>
		protected static string MomentlessOid(string oid) {
			return Oid.FromToken(oid, MetaModel).Momentless.Token;
		}

		/// <summary>
		/// Builds the parts every activity shares; callers then set verb, summary and targets. The
		/// object must resolve to a known asset type, since that type's view-rights mask becomes
		/// the SecurityMask header.
		/// </summary>
		protected static Activity CreateBaseActivity(MetaEvent source) {
			var baseActivity = new Activity();
			var body = new ActivityBody();
			body.actor = GetActor(source.Body.Member);
			body.time = source.Body.Timestamp;
			body.provider = new Dictionary<string, string> { { "Stream", source.GetHeader("SourceStream") }, { "GUID", source.GetHeader("GUID") } };
			body.@object = GetActivityObject(source.Body.Asset);
			baseActivity.AddHeader("Project", source.GetHeader("Project"));
			baseActivity.AddHeader("Version", 1);
			baseActivity.AddHeader("SourceGUID", source.GetHeader("GUID"));
			var assetType = MetaModel.GetAssetType(body.@object.assetType);
			baseActivity.AddHeader("SecurityMask", assetType.ViewRights.Mask);
			baseActivity.Body = body;
			return baseActivity;
		}

		/// <summary>
		/// Falls back to a placeholder when the lookup yields null or an object that is not a
		/// MemberDTO, since the as-cast gives null in both cases; the placeholder keeps the actor
		/// id and marks the other fields '[missing]'.
		/// </summary>
		protected static MemberDTO GetActor(string actorId) {
			var actor = GetActivityObject(actorId) as MemberDTO;
			if(actor == null) {
				actor = new MemberDTO {
					id = actorId,
					assetType = "Member",
					displayName = "[missing]",
					email = "[missing]",
					username = "[missing]",
					avatar = Oid.Null.Token
				};
			}
			return actor;
		}

		protected static IActivityObject GetActivityObject(string id) {
			Oid oid;
			// The success flag of TryFromToken is ignored; whatever oid it produces is passed on,
			// and RetrieveActivityObject returns null for a null oid.
			Oid.TryFromToken(id, MetaModel, out oid);
			return GetActivityObject(oid);
		}

		/// <summary>
		/// An asset that retrieval reports as missing becomes a GenericDTO with the oid's token and
		/// type and a '[missing]' display name, instead of an exception.
		/// </summary>
		protected static IActivityObject GetActivityObject(Oid id) {
			try {
				return RetrieveActivityObject(id);
			} catch(AssetMissingException) {
				return new GenericDTO {id = id.Token, assetType = id.AssetType.Token, displayName = "[missing]"};
			}
		}

		/// <summary>
		/// The first matching type test wins, so the order of these checks decides the DTO for a
		/// type that passes several. Deleted assets are included, and the activity-stream view is
		/// used only when the oid carries a moment; types matching no check give null.
		/// </summary>
		protected static IActivityObject RetrieveActivityObject(Oid id) {
			if(id == null || id.AssetType == null) {
				return null;
			}
			if(id.AssetType.Is(MetaModel.ResolveName("Member"))) {
				return MappingBuilder.For<MemberDTO>().IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token);
			}
			if(id.AssetType.Is(MetaModel.ResolveName("Workitem"))) {
				return MappingBuilder.For<WorkItemDTO>().IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token);
			}
			if(id.AssetType.Is(MetaModel.ResolveName("BaseAsset"))) {
				return MappingBuilder.For<AssetDTO>().IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token);
			}
			if(id.AssetType.Is(MetaModel.ResolveName("Link"))) {
				return MappingBuilder.For<LinkDTO>("Link").IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token);
			}
			if(id.AssetType.Is(MetaModel.ResolveName("Attachment"))) {
				return MappingBuilder.For<GenericDTO>("Attachment").IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token);
			}
			if(id.AssetType.Is(MetaModel.ResolveName("Concept"))) {
				// Without a moment a Concept is retrieved with no ConsiderActivityStream step at
				// all.
				return id.HasMoment ? MappingBuilder.For<GenericDTO>("Concept").IncludeDeleted().ConsiderActivityStream(id.HasMoment).Retrieve(id.Token) : MappingBuilder.For<GenericDTO>("Concept").IncludeDeleted().Retrieve(id.Token);
			}
			return null;
		}

		/// <summary>
		/// Accepts relation attributes whose related type is BaseAsset, except those named Prior or
		/// Now and the Member.Followers token.
		/// </summary>
		private static bool IsRelationOfInterest(IAttributeDefinition attr) {
			var classHierarchyAttributes = new[] {"BaseAsset"};
			var reflexiveNames = new[] {"Prior", "Now"};
			var followerNames = new[] { "Member.Followers" };
			return attr.AttributeType == AttributeType.Relation && attr.RelatedAssetType != null &&
			       reflexiveNames.Contains(attr.Name) == false &&
			       followerNames.Contains(attr.Token) == false &&
			       classHierarchyAttributes.Any(assetType => attr.RelatedAssetType.Is(MetaModel.ResolveName(assetType)));
		}

		/// <summary>
		/// Combines the relations of interest with three named attributes, each added only when the
		/// asset type defines it.
		/// </summary>
		private static AttributeSelection GetRelations(Oid assetOid) {
			var explicitAttributes = new[] { "BlockedPrimaryWorkitems", "BlockedEpics", "Scope" };
			var attributeDefinitions = assetOid.AssetType.GetBasicAttributeDefinitions().Where(IsRelationOfInterest).ToList();
			
			foreach(var name in explicitAttributes) {
				IAttributeDefinition attribute;
				if(assetOid.AssetType.TryGetAttributeDefinition(name, out attribute)) {
					attributeDefinitions.Add(attribute);
				}
			}
			return new AttributeSelection(attributeDefinitions);
		}

		/// <summary>Gets all asset oids that are relations of an asset</summary>
		/// <param name="oidToken">The oid to check</param>
		/// <param name="moment">The 'as of' moment when getting relations</param>
		/// <returns>Oids of assets that are 1st level BaseAsset or Scope relations of the assset at the given moment.</returns>
		protected static ICollection<Oid> GetRelatedAssets(string oidToken, int moment) {
			var assetOid = Oid.FromToken(oidToken, MetaModel);
			var query = new Query2(assetOid) {Selection = GetRelations(assetOid), ConsiderDeleted = true, MomentSlice = moment, ConsiderActivityStream = true};
			var related = DataRetriever.Retrieve(query).Assets[0];

			var relatedAssets = new List<Oid>();
			// Flattens the values of every selected attribute into one list, dropping entries
			// whose string form equals the null oid's and casting the rest to Oid.
			related.Attributes.Select(attr => related.GetAttributeValues(attr.Definition)).ToList().ForEach(attrValue => {
				relatedAssets.AddRange(attrValue.Cast<object>().Where(val => val.ToString() != Oid.Null.ToString()).Select(val => (Oid) val));
			});

			return relatedAssets;
		}

		/// <summary>
		/// Finds rooms that show the given workitem as of the moment; assets not of these five
		/// types get an empty list.
		/// </summary>
		protected static ICollection<Oid> GetRelatedRooms(string oidToken, int moment) {
			var roomAssets = new[] {"Story", "Defect", "TestSet", "Test", "Task" };
			var assetOid = Oid.FromToken(oidToken, MetaModel);
			if(!roomAssets.Contains(assetOid.AssetType.ToString())) {
				return new List<Oid>();
			}
			// A room matches when its scope tree contains the workitem and each group holds: no
			// schedule or one whose scopes contain it, no scope label or one whose scopes contain
			// it, and team filtering off, no team, or a team that owns it.
			var rooms = MappingBuilder.For<RoomDTO>().AsOf(moment)
				.Where("Scope.ChildrenMeAndDown.Workitems", assetOid)
				.Where(f => { 
					f.Or().Where("Schedule", Oid.Null)
					.Or().Where("Schedule.ScheduledScopes.Workitems", assetOid); 
				})
				.Where(f => {
					f.Or().Where("ScopeLabel", Oid.Null)
					.Or().Where("ScopeLabel.Scopes.ChildrenMeAndDown.Workitems", assetOid);
				}).Where(f => {
					f.Or().Where("FilterByTeam", false)
					.Or().Where("Team", Oid.Null)
					.Or().Where("Team.Workitems", assetOid);
				}); 

			var roomDtoList = rooms.Retrieve().ToList();

			//This condition filters the results so that if the Team of the room is HierarchyNull team, only rooms with team filter set true and is also hierarchy null team are returned.
			//This is because the default value for Team of Hierarchy Null Team room is also HierarchyNull Team and we do not want to return all rooms where FilterByTeam is false.
			if(roomDtoList.Any(room => room.FilterByTeam && room.Team.IsNull)) {
				// Reads the workitem's own team as of the moment; unless that value is exactly the
				// string "NULL", rooms with FilterByTeam set and a null Team are removed.
				var teamOid = MappingBuilder.For<WorkItemDTO>().ConsiderDeleted().AsOf(moment).Retrieve(assetOid.Momentless.Token).team;
				if(teamOid == null || teamOid != "NULL") {
					roomDtoList = roomDtoList.Where(x => !x.FilterByTeam || !x.Team.IsNull).ToList();
				}
			}
			return roomDtoList.Select(x => Oid.FromToken(x.ID, MetaModel)).ToList();
		}

		protected static void StreamForAllRelations(string oidToken, int moment, Activity ev, StreamBatch batch) {
			var relatedAssets = GetRelatedAssets(oidToken, moment);
			foreach(var oid in relatedAssets) {
				batch.AddToStream(oid.Token, ev);
			}
		}

		protected static void StreamForAllRooms(string oidToken, int moment, Activity ev, StreamBatch batch) {
			var relatedRooms = GetRelatedRooms(oidToken, moment);
			foreach(var oid in relatedRooms) {
				batch.AddToStream(oid.Token, ev);
			}
		}

		/// <summary>
		/// Only issue activities fan out further: the issue's non-deleted blocked workitems and
		/// epics are read as of the moment, and each blocked item's rooms and related assets
		/// receive the activity.
		/// </summary>
		protected static void StreamForBlockedItems(Activity activity, int moment, StreamBatch batch) {
			if(activity.Body.@object.assetType == "Issue") {
				var issue = Oid.FromToken(activity.Body.@object.id, MetaModel);
				var query = new Query2(issue) {ConsiderDeleted = true, MomentSlice = moment, ConsiderActivityStream = true};
				var primaryWorkitemDef = issue.AssetType.GetAttributeDefinition("BlockedPrimaryWorkitems[IsDeleted='false']");
				query.Select(primaryWorkitemDef);
				var epicDef = issue.AssetType.GetAttributeDefinition("BlockedEpics[IsDeleted='false']");
				query.Select(epicDef);
				var result = DataRetriever.Retrieve(query);
				var asset = result.Assets[0];
				var blocks = asset.GetAttribute(primaryWorkitemDef).Values.Cast<object>().Concat(asset.GetAttribute(epicDef).Values.Cast<object>());

				
				foreach(var token in blocks) {
					StreamForAllRooms(token.ToString(), moment, activity, batch);
					StreamForAllRelations(token.ToString(), moment, activity, batch);
				}
			}
		}
	}
}
