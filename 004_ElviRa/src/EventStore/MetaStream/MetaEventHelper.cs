/*
 * Builds a MetaEvent that describes one asset change from an EventEntry. GenerateMetaEvent first
 * reads the asset's Prior reference at the event moment. A null prior selects the create path and
 * anything else selects the update path. It then takes the cached attribute-selection chunks for
 * that asset type and path, and fetches the asset's attributes one query per chunk. The update
 * path fetches them both at the event moment and just before it. These attribute states are then
 * enumerated or diffed into MetaChange records. The constructor picks the legacy or rejiggered
 * chunking policy once from configuration, and the chunk cache is shared by all calls on the
 * instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Newtonsoft.Json;
using ElviRa.Data;
using ElviRa.Eventing;
using ElviRa.Meta;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa.EventStore.MetaStream {
    public class MetaEventHelper {
        /// <summary>
        /// Turns a full attribute selection into the list of selections that are retrieved one
        /// query each. The constructor assigns it and it never changes afterwards.
        /// </summary>
        private readonly Func<AttributeSelection,IEnumerable<AttributeSelection>> _chunkingPolicyForCreate;
        private readonly Func<AttributeSelection, IEnumerable<AttributeSelection>> _chunkingPolicyForUpdate;
        /// <summary>
        /// Backing field for ListAssetType, filled on first access.
        /// </summary>
        private IAssetType _listAssetType;
        private readonly IMetaModel _metaModel;
        private readonly Services _services;
        /// <summary>
        /// Configuration switch, defaulting to true, that picks the rejiggered chunking policies
        /// over the legacy ones.
        /// </summary>
        private readonly bool _useRejiggeredAttributes = Utility.Configuration.GetBool("ElviRa.EventStore.MetaStream.UseRejiggeredAttributes", true);

        /// <summary>
        /// Names added to every selection whenever the asset type defines an attribute by that
        /// name, in addition to its basic and custom attributes.
        /// </summary>
        private readonly string[] _extraAttributeNames = new[] {"BlockingIssues", "BlockedPrimaryWorkitems", "BlockedEpics", "Goals",
            "AffectedByDefects", "AffectedPrimaryWorkitems", "ChangeSets", "Dependants", "Dependencies", "Issues", "Requests", "Epics",
            "PrimaryWorkitems", "TargetedBy", "Workitems", "StrategicThemes", "TaggedWith"};

        /// <summary>
        /// These names are removed from every built selection and are never reported as changed by
        /// AttrsDiffer. BlockingIssues is also in the extra list, so it always ends up removed.
        /// </summary>
        private readonly string[] _excludedAttributes = new [] { "BlockingIssues", "MorphedFrom", "MorphedInto"};
        /// <summary>
        /// Chunk cache keyed by asset type token plus "Created" or "Changed". Entries are only ever
        /// added, never replaced or cleared.
        /// </summary>
        private readonly IDictionary<string, IEnumerable<AttributeSelection>> _attrSelectionsChunks = new Dictionary<string, IEnumerable<AttributeSelection>>();
        /// <summary>
        /// Upper bound on the attribute count of each size-limited chunk, read from configuration
        /// with a default of 8.
        /// </summary>
        private readonly int maxAttrs = Utility.Configuration.GetInt("ElviRa.EventStore.MetaStream.MaxAttrs", 8);

        public MetaEventHelper(IMetaModel metaModel, IDataStore dataStore) {
            _services = new ElviRa.UnauthenticatedServices.BackdoorServices(metaModel, dataStore); // Backdoor services we can use these to get versions from the past too!
            _metaModel = metaModel;
            // The explicit delegate cast gives the conditional expression a common type, since the
            // two method groups have no natural type on their own.
            _chunkingPolicyForCreate = _useRejiggeredAttributes ? RejiggeredChunkingPolicyForCreate : (Func<AttributeSelection, IEnumerable<AttributeSelection>>) LegacyChunkingPolicyForCreate;
            _chunkingPolicyForUpdate = _useRejiggeredAttributes ? RejiggeredChunkingPolicyForUpdate : (Func<AttributeSelection, IEnumerable<AttributeSelection>>)LegacyChunkingPolicyForUpdate;
        }

        /// <summary>
        /// Resolves the "List" asset type from the meta model on first use and reuses it
        /// afterwards. IsRelation uses it to exclude list-valued relations.
        /// </summary>
        private IAssetType ListAssetType {
            get {
                if(_listAssetType == null) {
                    _listAssetType = (IAssetType) _metaModel.ResolveName("List");
                }
                return _listAssetType;
            }
        }

        /// <summary>
        /// Decides whether attribute key counts as changed between state a and state b. Dotted keys
        /// (display-by paths) and Prior never count. A null b makes every other key count, and
        /// excluded names never count. A key present in only one state counts. Otherwise the
        /// comparison strings are compared, so "Foo" against "Bar" yields true.
        /// </summary>
        private bool AttrsDiffer(Dictionary<string, IAttribute> a, Dictionary<string, IAttribute> b, string key) {
            if (key.Contains(".") || key == "Prior") {
                // just display-bys, or lame prior reference
                return false;
            }
            if (b == null) {
                return true;
            }
            if(_excludedAttributes.Contains(key)) {
                // One of the blacklisted attributes, don't report on them.
                return false;
            }
            // weird cases where one is null, diff
            if(b.ContainsKey(key) != a.ContainsKey(key)) {
                return true;
            }
            // two are null
            if(!b.ContainsKey(key) && !a.ContainsKey(key)) {
                return false;
            }
            return !GetComparisonValue(a[key]).Equals(GetComparisonValue(b[key]));
        }

        /// <summary>
        /// Blob attributes compare by their cache key rather than their content. Every other type
        /// compares by its ToString text.
        /// </summary>
        private static string GetComparisonValue(IAttribute attribute) {
            if (attribute.Definition.AttributeType == AttributeType.Blob) {
                return (((Blob) attribute.Value).CacheKey);
            }
            return attribute.ToString();
        }

        /// <summary>
        /// Reads the display text from the same state dictionary. When a DisplayByAttribute exists,
        /// the dictionary must hold an entry under that attribute's name, or the indexer throws
        /// KeyNotFoundException.
        /// </summary>
        private static string GetDisplayValue(Dictionary<string, IAttribute> asset, IAttributeDefinition attr) {
            if (attr.DisplayByAttribute != null) {
                attr = attr.DisplayByAttribute;
            }
            return DisplayValue(asset[attr.Name].Value, attr);
        }

        /// <summary>
        /// Numbers and dates are formatted through the DB.Real and DB.DateTime wrappers. Every
        /// other type uses plain ToString.
        /// </summary>
        private static string DisplayValue(object value, IAttributeDefinition attr) {
            if (attr.AttributeType == AttributeType.Numeric) {
                return new DB.Real(value).ToString();
            }
            if (attr.AttributeType == AttributeType.Date) {
                return new DB.DateTime(value).ToString();
            }
            return value.ToString();
        }

        /// <summary>
        /// DB.Null becomes an empty string. Numeric values must actually be doubles and date values
        /// DateTimes, or the casts throw InvalidCastException. Dates are written as ISO 8601.
        /// </summary>
        private static string SerializeValue(object value, IAttributeDefinition attr) {
            if (value == (object)DB.Null) { return string.Empty; }
            if (attr.AttributeType == AttributeType.Numeric) {
                return ((double)value).Serialize();
            }
            if (attr.AttributeType == AttributeType.Date) {
                return ((DateTime)value).ToIso8601();
            }
            return value.ToString();
        }

        /// <summary>
        /// Marks a value as an Oid only for Relation attributes. A relation whose related asset
        /// type is List, or derives from it, counts as not an Oid.
        /// </summary>
        private bool IsRelation(IAttributeDefinition attr) {
            return attr.RelatedAssetType != null && attr.RelatedAssetType.Is(ListAssetType)
                ? false
                : attr.AttributeType == AttributeType.Relation;
        }

        /// <summary>
        /// Create-path scalar change: a Set with no old value, never marked as a moment change.
        /// </summary>
        private MetaChange GetChange(Dictionary<string, IAttribute> newState, IAttributeDefinition attr) {
            return new MetaChange {
                Name = attr.Name,
                Change = ChangeVerb.Set,
                NewValue = SerializeValue(newState[attr.Name].Value, attr),
                NewDisplayValue = GetDisplayValue(newState, attr),
                MomentChange = false,
                IsOid = IsRelation(attr),
            };
        }

        private MetaChange GetChange(Dictionary<string, IAttribute> newState, Dictionary<string, IAttribute> oldState, IAttributeDefinition attr) {
            // For relations, this is true when both values point to the same asset once the moment
            // is stripped, meaning only the moment moved. For other types it is true when the
            // display texts match even though the compared values differed.
            var momentChange = attr.AttributeType == AttributeType.Relation
                ? GetMomentlessValue(newState[attr.Name].Value) == GetMomentlessValue(oldState[attr.Name].Value)
                : GetDisplayValue(newState, attr) == GetDisplayValue(oldState, attr);
            return new MetaChange {
                Name = attr.Name,
                Change = ChangeVerb.Set,
                NewValue = SerializeValue(newState[attr.Name].Value, attr),
                OldValue = SerializeValue(oldState[attr.Name].Value, attr),
                NewDisplayValue = GetDisplayValue(newState, attr),
                OldDisplayValue = GetDisplayValue(oldState, attr),
                MomentChange = momentChange,
                IsOid = IsRelation(attr),
            };
        }

        /// <summary>
        /// Parses the value's text as an Oid token through the meta model and returns the token of
        /// its momentless form. The value must therefore be an Oid-like token.
        /// </summary>
        private string GetMomentlessValue(object value) {
            var oid = Oid.FromToken(value.ToString(), _metaModel);
            return oid.Momentless.Token;
        }

        /// <summary>
        /// True when the list holds the same asset as newValue at some moment, but not this exact
        /// value. For example, asset X at moment 2 against a list holding X at moment 1 gives true,
        /// and against a list holding X at moment 2 gives false.
        /// </summary>
        private bool ChangesMomentOnly(object newValue, IList valueList) {
            var momentlessValues = valueList.Cast<object>().Select(value => GetMomentlessValue(value)).ToList();
            var myMomentlessValue = GetMomentlessValue(newValue);
            return momentlessValues.Contains(myMomentlessValue) && (!valueList.Contains(newValue));
        }

        /// <summary>
        /// Create-path multivalue attribute: each value becomes an Added change. Display texts are
        /// matched by index, so the display attribute's value list must line up with the value list
        /// in order and length.
        /// </summary>
        private IEnumerable<MetaChange> GetChanges(Dictionary<string, IAttribute> newState, IAttributeDefinition attr) {
            // at this point we already know we are dealing with a multivalue
            var displayAttr = GetDisplayAttr(attr);
            var values = newState[attr.Name].Values;
            var newDisplay = newState[displayAttr.Name].Values;
            return values.Cast<object>().Select((val, idx) => new MetaChange() {
                Name = attr.Name,
                Change = ChangeVerb.Added,
                NewValue = SerializeValue(val, attr),
                NewDisplayValue = DisplayValue(newDisplay[idx], displayAttr),
                MomentChange = false,
                IsOid = IsRelation(attr),
            });
        }

        /// <summary>
        /// Update-path multivalue diff using IList.Contains equality. For example, old [A, B] and
        /// new [B, C] yield Added C and Removed A. Removed entries carry the old value in the
        /// NewValue and NewDisplayValue fields. Display texts are matched by index within each
        /// state.
        /// </summary>
        private IEnumerable<MetaChange> GetChanges(Dictionary<string, IAttribute> newState, Dictionary<string, IAttribute> oldState, IAttributeDefinition attr) {
            // at this point we already know we are dealing with a multivalue
            var displayAttr = GetDisplayAttr(attr);
            var result = new List<MetaChange>();
            IList newValues = newState[attr.Name].Values;
            IList newDisplay = newState[displayAttr.Name].Values;
            IList oldValues = oldState[attr.Name].Values;
            IList oldDisplay = oldState[displayAttr.Name].Values;
            // added
            for (var i = 0; i < newValues.Count; i++) {
                if (!oldValues.Contains(newValues[i])) {
                    result.Add(new MetaChange
                               {
                                   Name = attr.Name,
                                   Change = ChangeVerb.Added,
                                   NewValue = SerializeValue(newValues[i], attr),
                                   NewDisplayValue = DisplayValue(newDisplay[i], displayAttr),
                                   MomentChange = IsRelation(attr) && ChangesMomentOnly(newValues[i], oldValues),
                                   IsOid = IsRelation(attr),
                               });
                }
            }
            // removed
            for (var i = 0; i < oldValues.Count; i++) {
                if (!newValues.Contains(oldValues[i])) {
                    result.Add(new MetaChange
                               {
                                   Name = attr.Name,
                                   Change = ChangeVerb.Removed,
                                   NewValue = SerializeValue(oldValues[i], attr),
                                   NewDisplayValue = DisplayValue(oldDisplay[i], displayAttr),
                                   MomentChange = IsRelation(attr) && ChangesMomentOnly(oldValues[i], newValues),
                                   IsOid = IsRelation(attr),
                               });
                }
            }
            return result;
        }

        /// <summary>
        /// Create-path changes: every non-dotted key in the new state is emitted. Multivalue
        /// attributes expand to one Added change per value, and scalar attributes become one Set
        /// each.
        /// </summary>
        private ICollection<MetaChange> GetChanges(Dictionary<string, IAttribute> newState, Oid oid) {
            // create event: scalar and multivalue attributes
            var scalarAttrs = newState.Where(x => !x.Key.Contains(".")).ToList(); // don't care about display-bys
            var changes = new List<MetaChange>();
            scalarAttrs.ForEach(x => {
                if (x.Value.Definition.IsMultivalue) {
                    changes.AddRange(GetChanges(newState, x.Value.Definition));
                }
                else {
                    changes.Add(GetChange(newState, x.Value.Definition));
                }
            });
            return changes;
        }

        /// <summary>
        /// Update-path changes. The differing keys are found first. Then the display-by attributes
        /// of changed relations, plus changed multivalue relations, are re-fetched into both
        /// states: the new state at oid and the old state at JustBeforeMe. This happens before
        /// building changes, because GetDisplayValue and GetChanges index those display keys.
        /// </summary>
        private ICollection<MetaChange> GetChanges(Dictionary<string, IAttribute> newState, Dictionary<string, IAttribute> oldState, Oid oid) {
            // ToList fixes the changed set before AddOrReplaceChangedAttributes writes new keys.
            // Enumerating the dictionary while those writes happen would throw.
            var changedAttrs = newState.Where(x => AttrsDiffer(newState, oldState, x.Key)).ToList();
            var multivalueDefs = changedAttrs.Select(x => x.Value.Definition).Where(def => def.AttributeType == AttributeType.Relation && def.IsMultivalue);
            var displayDefs = GetDisplayByAttributeDefinitions(changedAttrs);
            var attributeChunks = DisplayByChunkingPolicy(new AttributeSelection(displayDefs.Concat(multivalueDefs)));
            AddOrReplaceChangedAttributes(newState, oid, attributeChunks);
            AddOrReplaceChangedAttributes(oldState, oid.JustBeforeMe(), attributeChunks);
            var changes = new List<MetaChange>();
            changedAttrs.ForEach(x => {
                if (x.Value.Definition.IsMultivalue) {
                    changes.AddRange(GetChanges(newState, oldState, x.Value.Definition));
                }
                else {
                    changes.Add(GetChange(newState, oldState, x.Value.Definition));
                }
            });
            return changes;
        }

        /// <summary>
        /// Retrieves the given chunks at oid's moment and overwrites or adds each attribute in the
        /// dictionary by name.
        /// </summary>
        private void AddOrReplaceChangedAttributes(Dictionary<string, IAttribute> newState, Oid oid, IEnumerable<AttributeSelection> attributeChunks) {
            var displayAttrs = GetAssetAttributes(oid, attributeChunks);
            foreach (var attr in displayAttrs) {
                newState[attr.Key] = attr.Value;
            }
        }

        private IEnumerable<IAttributeDefinition> GetDisplayByAttributeDefinitions(List<KeyValuePair<string, IAttribute>> changedAttrs) {
            return GetDisplayByAttributeDefinitions(changedAttrs.Select(x => x.Value.Definition));
        }

        /// <summary>
        /// For each Relation definition, pairs it with its display attribute. Pairs where the
        /// display attribute is the definition itself are dropped, so only distinct display-by
        /// definitions remain.
        /// </summary>
        private IEnumerable<IAttributeDefinition> GetDisplayByAttributeDefinitions(IEnumerable<IAttributeDefinition> attrs) {
            return attrs.Where(def => def.AttributeType == AttributeType.Relation)
                .Select(def => new Tuple<IAttributeDefinition, IAttributeDefinition>(def, GetDisplayAttr(def)))
                .Where(p => !p.Item1.Equals(p.Item2))
                .Select(p => p.Item2);
        }

        private IAttributeDefinition GetDisplayAttr(IAttributeDefinition attr) {
            // Single-value attributes return DisplayByAttribute, or the attribute itself when none
            // is defined.
            if (!attr.IsMultivalue) return attr.DisplayByAttribute ?? attr;
            // For a multivalue relation with a related type, this builds the dotted path from the
            // attribute name and the related type's default display-by. For example, "Owners" with
            // default "Name" resolves "Owners.Name" on the owning asset type.
            return attr.RelatedAssetType == null
                    ? attr.DisplayByAttribute ?? attr
                    : attr.AssetType.GetAttributeDefinition(attr.Name + "." + attr.RelatedAssetType.DefaultDisplayByAttribute.Name);
        }

        /// <summary>
        /// Collects basic attributes, then the extra names the type defines, then custom
        /// attributes, and finally drops the excluded names.
        /// </summary>
        private AttributeSelection GetAttributeSelection(IAssetType assetType) {
            var list = new List<IAttributeDefinition>();
            var basicAttributes = assetType.GetBasicAttributeDefinitions();
            var customAttibutes = assetType.GetAllAttributeDefinitions().Where(attr => attr.IsCustom).ToList();
            var extraAttributeDefs = new List<IAttributeDefinition>();
            _extraAttributeNames.ForEach(x => {
                if(assetType.TryGetAttributeDefinition(x, out var foundDef)) {
                    extraAttributeDefs.Add(foundDef);
                }
            });
            list.AddRange(basicAttributes);
            list.AddRange(extraAttributeDefs);
            list.AddRange(customAttibutes);
            list.RemoveAll(attr => _excludedAttributes.Contains(attr.Name));
            return new AttributeSelection(list);
        }

        /// <summary>
        /// The cache key separates create and update selections per asset type. ToList materializes
        /// the policy output so the cached chunks are not re-evaluated lazily on each use.
        /// </summary>
        private IEnumerable<AttributeSelection> GetAttributeSelectionChunks(IAssetType assetType, bool isNew) {
            var key = assetType.Token + (isNew ? "Created" : "Changed");
            if (_attrSelectionsChunks.TryGetValue(key, out var chunks)) {
                return chunks;
            }
            var attributeSelection = GetAttributeSelection(assetType);
            chunks = isNew
                ? _chunkingPolicyForCreate(attributeSelection).ToList()
                : _chunkingPolicyForUpdate(attributeSelection).ToList();
            _attrSelectionsChunks.Add(key, chunks);
            return chunks;
        }

        /// <summary>
        /// Legacy create appends the display-bys of relations, then splits everything into chunks
        /// of maxAttrs. For example, 20 attributes plus 4 display-bys make chunks of 8, 8 and 8.
        /// </summary>
        private IEnumerable<AttributeSelection> LegacyChunkingPolicyForCreate(AttributeSelection attrs) {
            return IncludeDisplayBys(attrs).ChunksOf(maxAttrs).Select(chunk => new AttributeSelection(chunk));
        }

        /// <summary>
        /// Legacy update fetches no display-bys up front. GetChanges adds them later for changed
        /// relations only.
        /// </summary>
        private IEnumerable<AttributeSelection> LegacyChunkingPolicyForUpdate(AttributeSelection attrs) {
            return attrs.ChunksOf(maxAttrs).Select(chunk => new AttributeSelection(chunk));
        }

        /// <summary>
        /// True for any multivalue attribute, and for single-value attributes that are non-dotted,
        /// non-relation and non-custom.
        /// </summary>
        private static bool IsNativeOrMultivalue(IAttributeDefinition attr) {
            return (!(attr.Name.Contains(".") || attr.AttributeType == AttributeType.Relation || attr.IsCustom)) || attr.IsMultivalue;
        }

        /// <summary>
        /// Splits single-value definitions into chunks of maxAttrs and appends every multivalue
        /// definition to the first chunk. For example, 10 single plus 2 multivalue with a max of 8
        /// give chunks of 10 and 2. With no single-value definitions, the whole selection is
        /// returned as one chunk.
        /// </summary>
        private IEnumerable<AttributeSelection> DisplayByChunkingPolicy(AttributeSelection attrs) {
            var chunks = attrs.Where(def => !def.IsMultivalue).ChunksOf(maxAttrs)
                .Select((chunk, i) => new AttributeSelection(i == 0 ? chunk.Concat(attrs.Where(def => def.IsMultivalue)) : chunk)).ToList();
            if (chunks.Any()) {
                return chunks;
            }
            return new [] {attrs};
        }

        /// <summary>
        /// Rejiggered create: one leading chunk holds all native and multivalue attributes with
        /// their display-bys, with no size limit. Other relations with their display-bys are
        /// ordered by name and followed by the remaining non-relations, and this sequence is split
        /// into chunks of maxAttrs.
        /// </summary>
        private IEnumerable<AttributeSelection> RejiggeredChunkingPolicyForCreate(AttributeSelection attrs) {
            var relations = attrs.Where(attr => !IsNativeOrMultivalue(attr) && attr.AttributeType == AttributeType.Relation);
            var nonRelations = attrs.Where(attr => !IsNativeOrMultivalue(attr) && attr.AttributeType != AttributeType.Relation);

            return new AttributeSelection(IncludeDisplayBys(attrs.Where(IsNativeOrMultivalue)))
                .Concat(IncludeDisplayBys(relations).OrderOrdinallyBy(attrDef => attrDef.Name).Concat(nonRelations).ChunksOf(maxAttrs)
                    .Select(chunk => new AttributeSelection(chunk)));
        }

        /// <summary>
        /// Rejiggered update: native and multivalue attributes go into one unbounded leading chunk,
        /// and the rest go into chunks of maxAttrs. No display-bys are included here.
        /// </summary>
        private IEnumerable<AttributeSelection> RejiggeredChunkingPolicyForUpdate(AttributeSelection attrs) {
            return new AttributeSelection(attrs.Where(IsNativeOrMultivalue))
                .Concat(attrs.Where(attr => !IsNativeOrMultivalue(attr)).ChunksOf(maxAttrs).Select(chunk => new AttributeSelection(chunk)));
        }

        private IEnumerable<IAttributeDefinition> IncludeDisplayBys(IEnumerable<IAttributeDefinition> attrs) {
            return attrs.Concat(GetDisplayByAttributeDefinitions(attrs));
        }

        /// <summary>
        /// Reads the asset's Prior reference as of the event moment, including deleted assets and
        /// the activity stream. It indexes Assets[0], so the query must return the asset.
        /// GenerateMetaEvent treats a null result as a creation.
        /// </summary>
        private Oid GetPriorOid(Oid assetOid) {
            var priorDef = assetOid.AssetType.GetAttributeDefinition("Prior");
            Query2 priorQuery = new Query2(assetOid.Momentless) {
                ConsiderDeleted = true,
                MomentSlice = assetOid.Moment,
                ConsiderActivityStream = true,
                Selection = new AttributeSelection(priorDef),
            };
            return (Oid)_services.Retrieve(priorQuery).Assets[0].GetAttributeValue(priorDef);
        }

        /// <summary>
        /// Runs one query per chunk, reusing the same query object and swapping only its Selection.
        /// The results are merged by definition name, and ToDictionary throws ArgumentException if
        /// two chunks return the same name.
        /// </summary>
        private Dictionary<string, IAttribute> GetAssetAttributes(Oid assetOid, IEnumerable<AttributeSelection> attributeChunks) {
            var allAttributes = new List<IAttribute>();
            var query = new Query2(assetOid.Momentless) {
                ConsiderDeleted = true,
                MomentSlice = assetOid.Moment,
                ConsiderActivityStream = true,
            };
            foreach (var attributeSelection in attributeChunks) {
                query.Selection = attributeSelection;
                allAttributes.AddRange(_services.Retrieve(query).Assets[0].Attributes);
            }
            var result = allAttributes.ToDictionary(x => x.Definition.Name, y => y);
            return result;
        }

        /// <summary>
        /// The attribute-selection timer covers the prior lookup and chunk choice. The retrieval
        /// timer covers both retrieval and diffing. Both are reported as millisecond headers.
        /// </summary>
        public MetaEvent GenerateMetaEvent(EventEntry ev) {
            var retrievalStopwatch = new Stopwatch();
            var attrChunkChoosingStopwatch = new Stopwatch();
            attrChunkChoosingStopwatch.Start();
            var priorOid = GetPriorOid(ev.AssetOid);
            // A null prior means the asset is new, which selects the "Created" chunks.
            var attrChunks = GetAttributeSelectionChunks(ev.AssetOid.AssetType, priorOid.IsNull);
            attrChunkChoosingStopwatch.Stop();
            retrievalStopwatch.Start();
            Dictionary<string, IAttribute> newState;
            Dictionary<string, IAttribute> oldState = null;
            ICollection<MetaChange> changes;
            if (!priorOid.IsNull) {
                newState = GetAssetAttributes(ev.AssetOid, attrChunks);
                // The old state uses the same chunks at the moment just before the event, so both
                // dictionaries share the same key set for diffing.
                oldState = GetAssetAttributes(ev.AssetOid.JustBeforeMe(), attrChunks);
                changes = GetChanges(newState, oldState, ev.AssetOid);
            } else {
                newState = GetAssetAttributes(ev.AssetOid, attrChunks);
                changes = GetChanges(newState, ev.AssetOid);
            }
            retrievalStopwatch.Stop();

            var body = new MetaEventBody {
                Member = ev.Instigator.Token,
                Asset = ev.AssetOid.Token,
                AssetType = ev.AssetOid.AssetType.Token,
                EventType = ev.EventDefinition.Name,
                Timestamp = ev.Created,
                Changes = changes,
                HasPrior = ((object) oldState) != null,
                PriorAsset = priorOid.Token,
            };
            // Project comes from SecurityScope when that attribute was retrieved, otherwise from
            // Oid.Null. The header uses its momentless token.
            var project = (!newState.ContainsKey("SecurityScope")) ? Oid.Null : (Oid)newState["SecurityScope"].Value;
            var result = new MetaEvent(body);
            result.AddHeader("Project", project.Momentless.Token);
            // The literal 1 matches MetaEvent.Version.
            result.AddHeader("Version", 1);
            result.AddHeader("RetrievalTime", retrievalStopwatch.ElapsedMilliseconds);
            result.AddHeader("AttrSelectionTime", attrChunkChoosingStopwatch.ElapsedMilliseconds);

            return result;
        }
    }
}
