// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): an asset
// type of the metamodel, with its own and inherited attributes and operations.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ElviRa.Meta
{
    internal partial class AssetType : IAssetType
    {
        private readonly MetaModel _meta;
        private readonly Dictionary<string, AttributeDefinition> _attributes = new Dictionary<string, AttributeDefinition>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, Operation> _operations = new Dictionary<string, Operation>(StringComparer.OrdinalIgnoreCase);
        private readonly List<AssetType> _derived = new List<AssetType>();
        private string _orderby;

        internal AssetType(MetaModel meta, string token, bool isabstract)
        {
            _meta = meta;
            Token = token;
            IsAbstract = isabstract;
        }

        public string Token { get; }

        public bool IsAbstract { get; }

        public AssetType Base { get; private set; }

        internal MetaModel Meta => _meta;

        public IAssetType Root => Base == null ? this : Base.Root;

        public IEnumerable<IAssetType> ConcreteAssetTypes => Subtypes().Where(type => !type.IsAbstract);

        private IEnumerable<AssetType> Subtypes() => new[] { this }.Concat(_derived.SelectMany(type => type.Subtypes()));

        public IAttributeDefinition IDAttribute => _attributes["ID"];

        public IAttributeDefinition DefaultOrderByAttribute => _attributes[_orderby ?? "ID"];

        public IAttributeDefinition DefaultDisplayByAttribute => _attributes.TryGetValue("Name", out var name) ? name : IDAttribute;

        private string _viewright;

        public NamedBit ViewRights => _meta.AllRights.First(right => right.Name == _viewright);

        internal void Define(XmlElement element, Func<string, AssetType> find)
        {
            if (element.HasAttribute("base"))
            {
                Base = find(element.GetAttribute("base"));
                Base._derived.Add(this);
            }
            if (element.HasAttribute("orderby"))
                _orderby = element.GetAttribute("orderby");
            if (element.HasAttribute("viewright"))
                _viewright = element.GetAttribute("viewright");
            if (Base == null)
                AddSystemAttributes();
            foreach (XmlElement attribute in element.SelectNodes("Attribute"))
                Add(AttributeDefinition.FromDefinition(this, attribute, find));
            foreach (XmlElement operation in element.SelectNodes("Operation"))
                _operations.Add(operation.GetAttribute("name"), new Operation(this, operation.GetAttribute("name"),
                    (AssetState)Enum.Parse(typeof(AssetState), operation.GetAttribute("state"))));
        }

        private void AddSystemAttributes()
        {
            Add(new SystemAttributeDefinition("ID", this, AttributeType.Relation, view => view.Oid.Momentless));
            Add(new SystemAttributeDefinition("Key", this, AttributeType.Opaque, view => view.Record.Key));
            Add(new SystemAttributeDefinition("Moment", this, AttributeType.Opaque, view => view.Version.Moment));
            Add(new SystemAttributeDefinition("AssetType", this, AttributeType.AssetType, view => view.Record.AssetType.Token));
            Add(new SystemAttributeDefinition("IsDeleted", this, AttributeType.Boolean, view => view.State == AssetState.Deleted));
            Add(new SystemAttributeDefinition("Prior", this, AttributeType.Relation, view => view.Prior));
            Add(new ValueAttributeDefinition("AssetState", this, AttributeType.State, false, true, null) { Default = AssetState.Active });
        }

        internal void Add(AttributeDefinition definition)
        {
            _attributes[definition.Name] = definition;
        }

        /// <summary>
        /// Copies the base type's attributes and operations that this type does not define itself,
        /// then does the same for the types derived from it.
        /// </summary>
        internal void Complete()
        {
            if (Base != null)
            {
                foreach (var inherited in Base._attributes.Values.Where(definition => !_attributes.ContainsKey(definition.Name)))
                    Add(inherited.DeriveFor(this));
                foreach (var inherited in Base._operations.Values.Where(operation => !_operations.ContainsKey(operation.Name)))
                    _operations.Add(inherited.Name, new Operation(this, inherited.Name, inherited.TargetState));
                _orderby = _orderby ?? Base._orderby;
                _viewright = _viewright ?? Base._viewright;
            }
            _derived.ForEach(type => type.Complete());
        }

        /// <summary>
        /// Creates the computed list of referring assets on the related type of each relation that
        /// names one, and on the types derived from it.
        /// </summary>
        internal void AddReciprocals()
        {
            foreach (var relation in _attributes.Values.OfType<ValueAttributeDefinition>().Where(definition => definition.ReciprocalName != null && definition.Base == null).ToList())
            {
                foreach (var target in ((AssetType)relation.RelatedAssetType).Subtypes())
                {
                    var reciprocal = new ReciprocalAttributeDefinition(relation.ReciprocalName, target, relation);
                    target.Add(reciprocal);
                    if (target == relation.RelatedAssetType)
                        relation.Reciprocal = reciprocal;
                }
            }
        }

        public IAttributeDefinition GetAttributeDefinition(string name)
        {
            return TryGetAttributeDefinition(name, out var definition) ? definition : throw new MetaException("Unknown attribute", Token + "." + name);
        }

        /// <summary>
        /// A name may be a path through relations ("DefaultRole.Name"), the full token
        /// ("Member.Name"), or a relation followed to every asset it reaches, the asset itself
        /// included ("ChildrenMeAndDown", "ParentMeAndUp").
        /// </summary>
        public bool TryGetAttributeDefinition(string name, out IAttributeDefinition definition)
        {
            definition = null;
            if (string.IsNullOrEmpty(name))
                return false;
            if (_attributes.TryGetValue(name, out var own))
            {
                definition = own;
                return true;
            }
            if (name.StartsWith(Token + ".", StringComparison.OrdinalIgnoreCase))
                return TryGetAttributeDefinition(name.Substring(Token.Length + 1), out definition);
            int dot = name.IndexOf('.');
            AttributeDefinition made;
            if (dot < 0)
            {
                var suffix = name.EndsWith("MeAndDown", StringComparison.Ordinal) ? "MeAndDown" : name.EndsWith("MeAndUp", StringComparison.Ordinal) ? "MeAndUp" : null;
                if (suffix == null || !_attributes.TryGetValue(name.Substring(0, name.Length - suffix.Length), out var step) || step.RelatedAssetType == null)
                    return false;
                made = new ClosureAttributeDefinition(name, this, step);
            }
            else
            {
                if (!TryGetAttributeDefinition(name.Substring(0, dot), out var relation) || relation.RelatedAssetType == null)
                    return false;
                if (!relation.RelatedAssetType.TryGetAttributeDefinition(name.Substring(dot + 1), out var target))
                    return false;
                made = new PathAttributeDefinition(name, this, (AttributeDefinition)relation, (AttributeDefinition)target);
            }
            _attributes[name] = made;
            definition = made;
            return true;
        }

        public IEnumerable<IAttributeDefinition> GetAllAttributeDefinitions() => _attributes.Values.Where(definition => !(definition is PathAttributeDefinition || definition is ClosureAttributeDefinition));

        public IEnumerable<IAttributeDefinition> GetBasicAttributeDefinitions() => GetAllAttributeDefinitions().Cast<AttributeDefinition>().Where(definition => definition.IsBasic);

        public bool TryGetOperation(string name, out IOperation operation)
        {
            operation = _operations.TryGetValue(name, out var own) ? own : null;
            return operation != null;
        }

        public IAttributeDefinition PrimaryRelation(IAssetType contextType)
        {
            return GetAllAttributeDefinitions().FirstOrDefault(definition => definition.AttributeType == AttributeType.Relation
                && !definition.IsMultivalue && !definition.IsReadOnly && contextType.Is(definition.RelatedAssetType));
        }

        public bool Is(IAssetType other) => other != null && (other == this || (Base != null && Base.Is(other)));

        public bool Is(object other) => Is(other as IAssetType);

        /// <summary>
        /// Attribute names and paths of this type first, then anything the metamodel knows.
        /// </summary>
        public object ResolveName(string name)
        {
            return TryGetAttributeDefinition(name, out var definition) ? definition : _meta.ResolveName(name);
        }

        public override string ToString() => Token;
    }
}
