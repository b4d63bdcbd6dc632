// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): attribute
// definitions of the metamodel. The base class also carries what ElviRa's own definition kinds
// (Meta/CustomTagAttributeDefinition, Meta/MultivalueNativeStringAttributeDefinition) build on;
// the stand-in keeps their values in its in-memory store like any other multi-value attribute.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml;

namespace ElviRa.Meta
{
    internal abstract partial class AttributeDefinition : IAttributeDefinition
    {
        private readonly AssetType _assettype;
        private readonly AttributeDefinition _base;

        protected AttributeDefinition(string name, AssetType assettype, AttributeType attributetype, bool isreadonly, bool isbasic)
        {
            Name = name;
            _assettype = assettype;
            AttributeType = attributetype;
            IsReadOnly = isreadonly;
            IsBasic = isbasic;
        }

        /// <summary>
        /// The copy of an inherited definition on a derived asset type.
        /// </summary>
        protected AttributeDefinition(AssetType assettype, AttributeDefinition basedef)
            : this(basedef.Name, assettype, basedef.AttributeType, basedef.IsReadOnly, basedef.IsBasic)
        {
            _base = basedef;
            RelatedAssetType = basedef.RelatedAssetType;
            IsCustom = basedef.IsCustom;
            IsSearchable = basedef.IsSearchable;
            Default = basedef.Default;
            ValidValues = basedef.ValidValues;
            Table = basedef.Table;
            KeyColumn = basedef.KeyColumn;
            ValueColumn = basedef.ValueColumn;
            DefinitionColumn = basedef.DefinitionColumn;
        }

        public string Name { get; }

        public string Token => _assettype.Token + "." + Name;

        public AttributeType AttributeType { get; }

        public AssetType AssetType => _assettype;

        IAssetType IAttributeDefinition.AssetType => _assettype;

        public IAssetType RelatedAssetType { get; protected set; }

        public virtual bool IsMultivalue => false;

        public bool IsReadOnly { get; protected set; }

        public bool IsBasic { get; private set; }

        public bool IsCustom { get; protected set; }

        public bool IsSearchable { get; protected set; }

        public AttributeDefinition Base => _base;

        IAttributeDefinition IAttributeDefinition.Base => _base;

        public virtual IAttributeDefinition ReciprocalRelation => _base?.ReciprocalRelation;

        /// <summary>
        /// For a relation, the path to what names the related assets, such as Story.Scope.Name.
        /// </summary>
        public IAttributeDefinition DisplayByAttribute =>
            AttributeType == AttributeType.Relation && RelatedAssetType != null
                ? _assettype.GetAttributeDefinition(Name + "." + RelatedAssetType.DefaultDisplayByAttribute.Name) : null;

        public virtual AttributeDefinition OrderByAttribute => this;

        /// <summary>
        /// For a relation: the filter token that limits it to its valid values, "$name" standing
        /// for a value of the asset that holds the relation.
        /// </summary>
        internal string ValidValues { get; set; }

        /// <summary>
        /// Value of a new asset before anything is set.
        /// </summary>
        internal object Default { get; set; }

        /// <summary>
        /// Where the store keeps the values: under the definition the inherited ones derive from.
        /// </summary>
        internal string StorageKey => _base == null ? Token : _base.StorageKey;

        /// <summary>
        /// Computed definitions hold no values of their own and cannot be set.
        /// </summary>
        internal virtual bool IsStored => true;

        /// <summary>
        /// The value the asset version holds: a list of values when the attribute is multi-valued.
        /// </summary>
        internal virtual object Read(AssetView view)
        {
            if (view.Version.Values.TryGetValue(StorageKey, out var value))
                return IsMultivalue ? new ArrayList((ICollection)value) : value;
            return IsMultivalue ? new ArrayList() : Default ?? Empty;
        }

        internal object Empty => AttributeType == AttributeType.Relation ? Oid.Null : (object)DB.Null;

        protected string Table { get; set; }
        protected string KeyColumn { get; set; }
        protected string ValueColumn { get; set; }
        protected string DefinitionColumn { get; set; }

        /// <summary>
        /// Converts a value to the representation the attribute holds; text is parsed invariantly,
        /// a token names an Oid, and null becomes the attribute's empty value.
        /// </summary>
        public virtual object Coerce(object value)
        {
            if (value is ElviRa.Relational.Expression expression && expression.Type == ElviRa.Relational.ExpressionType.Null)
                value = null;
            if (value == null || value == DB.Null)
                return Empty;
            var text = value as string;
            switch (AttributeType)
            {
                case AttributeType.Relation:
                    if (value is Oid || value is Moniker)
                        return value;
                    if (text != null)
                        return text.Length == 0 ? Oid.Null : Oid.FromToken(text, _assettype.Meta);
                    if (value is int || value is long)
                        return new Oid(RelatedAssetType, Convert.ToInt32(value, CultureInfo.InvariantCulture));
                    break;
                case AttributeType.Text:
                case AttributeType.LongText:
                case AttributeType.LocalizerTag:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
                case AttributeType.AssetType:
                    return value is IAssetType type ? type.Token : Convert.ToString(value, CultureInfo.InvariantCulture);
                case AttributeType.Numeric:
                    if (text != null && text.Trim().Length == 0)
                        return Empty;
                    return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                case AttributeType.LongInt:
                    return Convert.ToInt64(value, CultureInfo.InvariantCulture);
                case AttributeType.Opaque:
                    return text != null && int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var number) ? number : value;
                case AttributeType.Boolean:
                    return text != null ? bool.Parse(text) : Convert.ToBoolean(value, CultureInfo.InvariantCulture);
                case AttributeType.Date:
                    if (value is DateTime date)
                        return date;
                    if (text != null)
                        return text.Length == 0 ? Empty : DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                    break;
                case AttributeType.Rank:
                    return value as Rank ?? new Rank(value);
                case AttributeType.State:
                    if (value is AssetState)
                        return value;
                    if (text != null)
                        return byte.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var state) ? (AssetState)state : (AssetState)Enum.Parse(typeof(AssetState), text, true);
                    return (AssetState)Convert.ToByte(value, CultureInfo.InvariantCulture);
                default:
                    return value;
            }
            throw new ArgumentTypeException(value);
        }

        /// <summary>
        /// The same kind of definition on a derived asset type: every kind, ElviRa's own included,
        /// has a constructor taking the asset type and the base definition.
        /// </summary>
        internal AttributeDefinition DeriveFor(AssetType assettype)
        {
            var constructor = GetType().GetConstructors(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                .First(ctor => ctor.GetParameters().Length == 2 && ctor.GetParameters()[0].ParameterType == typeof(AssetType));
            return (AttributeDefinition)constructor.Invoke(new object[] { assettype, this });
        }

        /// <summary>
        /// Builds the kind a definition-file element asks for.
        /// </summary>
        internal static AttributeDefinition FromDefinition(AssetType assettype, XmlElement element, Func<string, AssetType> find)
        {
            var name = element.GetAttribute("name");
            var type = (AttributeType)Enum.Parse(typeof(AttributeType), element.GetAttribute("type"));
            bool flag(string attribute) => element.GetAttribute(attribute) == "true";
            AttributeDefinition result;
            switch (element.GetAttribute("kind"))
            {
                case "CustomTag":
                    result = new CustomTagAttributeDefinition(name, assettype, type, flag("readonly"), flag("basic"), false);
                    break;
                case "Path":
                    result = new AliasAttributeDefinition(name, assettype, type, find(element.GetAttribute("related")), element.GetAttribute("path"));
                    break;
                case "CreatedBy":
                    result = new CreatedByAttributeDefinition(name, assettype, find(element.GetAttribute("related")));
                    break;
                case "MultiValueNativeString":
                    result = new MultiValueNativeStringAttributeDefinition(name, assettype, type, flag("readonly"), flag("basic"),
                        element.GetAttribute("table"), element.GetAttribute("keycolumn"), element.GetAttribute("valuecolumn"));
                    break;
                default:
                    var related = element.HasAttribute("related") ? find(element.GetAttribute("related")) : null;
                    var reciprocal = element.HasAttribute("reciprocal") ? element.GetAttribute("reciprocal") : null;
                    result = flag("multi")
                        ? new MultiRelationAttributeDefinition(name, assettype, related, flag("readonly"), flag("basic"), reciprocal)
                        : (AttributeDefinition)new ValueAttributeDefinition(name, assettype, type, flag("readonly"), flag("basic"), related) { ReciprocalName = reciprocal };
                    break;
            }
            result.IsBasic = flag("basic");
            result.IsCustom = flag("custom");
            result.IsSearchable = flag("searchable");
            if (element.HasAttribute("validvalues"))
                result.ValidValues = element.GetAttribute("validvalues");
            if (element.HasAttribute("default"))
                result.Default = result.Coerce(element.GetAttribute("default"));
            return result;
        }

        public override string ToString() => Token;
    }

    /// <summary>
    /// A single stored value, or a single relation.
    /// </summary>
    internal class ValueAttributeDefinition : AttributeDefinition
    {
        public ValueAttributeDefinition(string name, AssetType assettype, AttributeType attributetype, bool isreadonly, bool isbasic, AssetType related)
            : base(name, assettype, attributetype, isreadonly, isbasic)
        {
            RelatedAssetType = related;
        }

        public ValueAttributeDefinition(AssetType assettype, ValueAttributeDefinition basedef) : base(assettype, basedef)
        {
            ReciprocalName = basedef.ReciprocalName;
        }

        internal string ReciprocalName { get; set; }

        internal IAttributeDefinition Reciprocal { get; set; }

        public override IAttributeDefinition ReciprocalRelation => Reciprocal ?? base.ReciprocalRelation;
    }

    /// <summary>
    /// A stored list of values: of Oids for a relation.
    /// </summary>
    internal class MultiRelationAttributeDefinition : ValueAttributeDefinition
    {
        public MultiRelationAttributeDefinition(string name, AssetType assettype, AssetType related, bool isreadonly, bool isbasic, string reciprocal)
            : base(name, assettype, related == null ? AttributeType.Text : AttributeType.Relation, isreadonly, isbasic, related)
        {
            ReciprocalName = reciprocal;
        }

        public MultiRelationAttributeDefinition(AssetType assettype, MultiRelationAttributeDefinition basedef) : base(assettype, basedef)
        {
        }

        public override bool IsMultivalue => true;
    }

    /// <summary>
    /// The assets whose relation points at this asset, read from the store; set through the
    /// relation it reflects.
    /// </summary>
    internal class ReciprocalAttributeDefinition : AttributeDefinition
    {
        private readonly ValueAttributeDefinition _relation;

        public ReciprocalAttributeDefinition(string name, AssetType assettype, ValueAttributeDefinition relation)
            : base(name, assettype, AttributeType.Relation, true, false)
        {
            _relation = relation;
            RelatedAssetType = relation.AssetType;
        }

        public override bool IsMultivalue => true;

        public override IAttributeDefinition ReciprocalRelation => _relation;

        internal override bool IsStored => false;

        internal override object Read(AssetView view)
        {
            var me = view.Oid.Momentless;
            var result = new ArrayList();
            foreach (var other in view.Store.Records.Where(record => record.AssetType.Is(_relation.AssetType)))
            {
                var version = other.VersionAt(view.Moment);
                if (version == null || !version.Values.TryGetValue(_relation.StorageKey, out var value))
                    continue;
                var points = _relation.IsMultivalue ? ((IList)value).Contains(me) : me.Equals(value);
                if (points)
                    result.Add(new Oid(other.AssetType, other.Key));
            }
            return result;
        }
    }

    /// <summary>
    /// An attribute reached through a relation, such as Member.DefaultRole.Name.
    /// </summary>
    internal class PathAttributeDefinition : AttributeDefinition
    {
        private readonly AttributeDefinition _relation;
        private readonly AttributeDefinition _target;

        public PathAttributeDefinition(string name, AssetType assettype, AttributeDefinition relation, AttributeDefinition target)
            : base(name, assettype, target.AttributeType, true, false)
        {
            _relation = relation;
            _target = target;
            RelatedAssetType = target.RelatedAssetType;
        }

        public override bool IsMultivalue => _relation.IsMultivalue || _target.IsMultivalue;

        internal override bool IsStored => false;

        internal override object Read(AssetView view)
        {
            var related = _relation.Read(view);
            var oids = related as IList ?? new ArrayList { related };
            var values = new ArrayList();
            foreach (Oid oid in oids)
            {
                var target = oid.IsNull ? null : view.Store.ViewOf(oid, view.Moment);
                if (target == null)
                    continue;
                var value = _target.Read(target);
                if (value is IList list)
                    values.AddRange(list);
                else
                    values.Add(value);
            }
            if (IsMultivalue)
                return values;
            return values.Count > 0 ? values[0] : _target.Empty;
        }
    }

    /// <summary>
    /// A value every asset has by virtue of being stored: its ID, key, moment, type and deletion.
    /// </summary>
    internal class SystemAttributeDefinition : AttributeDefinition
    {
        private readonly Func<AssetView, object> _read;

        public SystemAttributeDefinition(string name, AssetType assettype, AttributeType attributetype, Func<AssetView, object> read)
            : base(name, assettype, attributetype, true, false)
        {
            _read = read;
            if (attributetype == AttributeType.Relation)
                RelatedAssetType = assettype;
        }

        public SystemAttributeDefinition(AssetType assettype, SystemAttributeDefinition basedef) : base(assettype, basedef)
        {
            _read = basedef._read;
            if (AttributeType == AttributeType.Relation)
                RelatedAssetType = assettype;
        }

        internal override bool IsStored => false;

        internal override object Read(AssetView view) => _read(view);
    }

    /// <summary>
    /// The assets a relation reaches from this one, step after step, this one included.
    /// </summary>
    internal class ClosureAttributeDefinition : AttributeDefinition
    {
        private readonly AttributeDefinition _step;

        public ClosureAttributeDefinition(string name, AssetType assettype, AttributeDefinition step)
            : base(name, assettype, AttributeType.Relation, true, false)
        {
            _step = step;
            RelatedAssetType = step.RelatedAssetType;
        }

        public override bool IsMultivalue => true;

        internal override bool IsStored => false;

        internal override object Read(AssetView view)
        {
            var reached = new ArrayList { view.Oid.Momentless };
            for (int i = 0; i < reached.Count; i++)
            {
                var from = i == 0 ? view : view.Store.ViewOf((Oid)reached[i], view.Moment);
                var next = from == null ? null : _step.Read(from);
                foreach (Oid oid in next as IList ?? new ArrayList { next })
                {
                    if (!oid.IsNull && !reached.Contains(oid))
                        reached.Add(oid);
                }
            }
            return reached;
        }
    }

    /// <summary>
    /// Another name for what a path of the same asset reads, such as a workitem's SecurityScope
    /// being its Scope.
    /// </summary>
    internal class AliasAttributeDefinition : AttributeDefinition
    {
        private readonly string _path;

        public AliasAttributeDefinition(string name, AssetType assettype, AttributeType attributetype, AssetType related, string path)
            : base(name, assettype, attributetype, true, false)
        {
            RelatedAssetType = related;
            _path = path;
        }

        public AliasAttributeDefinition(AssetType assettype, AliasAttributeDefinition basedef) : base(assettype, basedef)
        {
            _path = basedef._path;
        }

        internal override bool IsStored => false;

        internal override object Read(AssetView view) => view.Read(AssetType.GetAttributeDefinition(_path));
    }

    /// <summary>
    /// The member whose save created the asset.
    /// </summary>
    internal class CreatedByAttributeDefinition : AttributeDefinition
    {
        public CreatedByAttributeDefinition(string name, AssetType assettype, AssetType member)
            : base(name, assettype, AttributeType.Relation, true, false)
        {
            RelatedAssetType = member;
        }

        public CreatedByAttributeDefinition(AssetType assettype, CreatedByAttributeDefinition basedef) : base(assettype, basedef)
        {
        }

        internal override bool IsStored => false;

        internal override object Read(AssetView view) => view.Store.AuditOf(view.Record.Versions[0].Moment).ChangedBy.Momentless;
    }

    internal class CustomAttributeDefinition : AttributeDefinition
    {
        public CustomAttributeDefinition(string name, AssetType assettype, AttributeType attributetype, bool isreadonly,
            AssetType relatedassettype, string reciprocalname, string orderbyname, string displaybyname,
            string table, string definitioncolumn, string keycolumn, string valuecolumn, bool isbasic, bool iscanned)
            : base(name, assettype, attributetype, isreadonly, isbasic)
        {
            RelatedAssetType = relatedassettype;
            Table = table;
            DefinitionColumn = definitioncolumn;
            KeyColumn = keycolumn;
            ValueColumn = valuecolumn;
            IsCustom = true;
        }

        public CustomAttributeDefinition(AssetType assettype, CustomAttributeDefinition basedef) : base(assettype, basedef)
        {
        }
    }

    internal class MultivalueAttributeDefinition : AttributeDefinition
    {
        public MultivalueAttributeDefinition(string name, AssetType assettype, AttributeType attributetype, bool isreadonly,
            bool isbasic, string table, string keycolumn, string valuecolumn)
            : base(name, assettype, attributetype, isreadonly, isbasic)
        {
            Table = table;
            KeyColumn = keycolumn;
            ValueColumn = valuecolumn;
        }

        public MultivalueAttributeDefinition(AssetType assettype, MultivalueAttributeDefinition basedef) : base(assettype, basedef)
        {
        }

        public override bool IsMultivalue => true;
    }
}
