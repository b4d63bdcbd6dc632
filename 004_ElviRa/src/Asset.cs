/*
 * Models an asset as an Oid, a type and attribute objects, one per attribute definition, created
 * when a value is first set or loaded. A single-valued attribute keeps the value read and a
 * pending value. A multi-valued one keeps the values read with pending additions, removals or a
 * whole new list, and works out its current list from them. Reading an attribute that was never
 * loaded or set throws, while setting creates it. AcceptChanges turns pending changes into the
 * read values, and Clone copies every attribute onto a new asset.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace ElviRa
{
    public interface IAsset
    {
        Oid Oid { get; }
        IAssetType AssetType { get; }
    }

    /// <summary>
    /// An asset as read from or written to the services: its Oid and the attributes that were
    /// selected or set. Changes are kept apart from the values read until AcceptChanges.
    /// </summary>
    public abstract class Asset : IAsset
    {
        private readonly IAssetType _assettype;
        /// <summary>
        /// Holds only attributes that were loaded or set; a definition missing here means the
        /// attribute was not selected.
        /// </summary>
        private readonly Dictionary<IAttributeDefinition, Core.Contract.Attribute> _attributes = new Dictionary<IAttributeDefinition, Core.Contract.Attribute>();

        protected Asset(IAssetType assettype, Oid oid)
        {
            _assettype = assettype ?? throw new ArgumentNullException("assettype");
            // A null oid becomes Oid.Null, so Oid is never null after construction.
            Oid = oid ?? Oid.Null;
        }

        /// <summary>
        /// Copies the other asset's attributes, each cloned onto this asset.
        /// </summary>
        protected Asset(Asset other) : this(other._assettype, other.Oid)
        {
            // Children is not copied; the copy starts with an empty list.
            IsViewOnly = other.IsViewOnly;
            foreach (var attribute in other._attributes.Values)
                _attributes.Add(attribute.Definition, attribute.Clone(this));
        }

        public Oid Oid { get; set; }

        public IAssetType AssetType => _assettype;

        /// <summary>
        /// True for a version read from history, which cannot be saved.
        /// </summary>
        public bool IsViewOnly { get; internal set; }

        public IEnumerable<IAttribute> Attributes => _attributes.Values.Cast<IAttribute>();

        /// <summary>
        /// Assets below this one when a query is read as a tree.
        /// </summary>
        public AssetList Children { get; } = new AssetList();

        protected abstract Core.Contract.Attribute BuildAttribute(IAttributeDefinition attribdef);

        public abstract Asset Clone();

        /// <summary>
        /// Null when the attribute was neither selected nor set on this asset.
        /// </summary>
        public IAttribute GetAttribute(IAttributeDefinition attribdef)
        {
            // A null definition gives null here rather than throwing, unlike the value getters.
            return attribdef != null && _attributes.TryGetValue(attribdef, out var attribute) ? attribute : null;
        }

        public IAttribute GetAttribute(string name) => GetAttribute(_assettype.GetAttributeDefinition(name));

        public object GetAttributeValue(IAttributeDefinition attribdef) => Loaded(attribdef).Value;

        public object GetAttributeValue(string name) => GetAttributeValue(_assettype.GetAttributeDefinition(name));

        /// <summary>
        /// False, with a null value, when the attribute was neither selected nor set.
        /// </summary>
        public bool TryGetAttributeValue(IAttributeDefinition attribdef, out object value)
        {
            var attribute = GetAttribute(attribdef);
            value = attribute?.Value;
            return attribute != null;
        }

        /// <summary>
        /// The value as T, or T's default when the attribute is missing or holds no value.
        /// </summary>
        public T GetAttributeValueOrDefault<T>(IAttributeDefinition attribdef)
        {
            // DB.Null counts as no value, so an int attribute holding DB.Null gives 0. Any other
            // value is cast directly to T.
            return TryGetAttributeValue(attribdef, out var value) && value != null && value != DB.Null ? (T)value : default(T);
        }

        /// <summary>
        /// A single-valued attribute gives a one-item list of its value.
        /// </summary>
        public IList GetAttributeValues(IAttributeDefinition attribdef) => Loaded(attribdef).Values;

        public IList GetAttributeValues(string name) => GetAttributeValues(_assettype.GetAttributeDefinition(name));

        /// <summary>
        /// On a multi-valued attribute this assigns the whole list and replaces what was read.
        /// </summary>
        public void SetAttributeValue(IAttributeDefinition attribdef, object value) => Ensure(attribdef).SetValue(value);

        public void SetAttributeValue(string name, object value) => SetAttributeValue(_assettype.GetAttributeDefinition(name), value);

        /// <summary>
        /// Throws MetaException when the definition is single-valued.
        /// </summary>
        public void AddAttributeValue(IAttributeDefinition attribdef, object value) => Multi(attribdef).AddValue(value);

        public void AddAttributeValue(string name, object value) => AddAttributeValue(_assettype.GetAttributeDefinition(name), value);

        public void AddAttributeValues(IAttributeDefinition attribdef, IEnumerable values)
        {
            foreach (var value in values)
                AddAttributeValue(attribdef, value);
        }

        public void AddAttributeValues(string name, IEnumerable values) => AddAttributeValues(_assettype.GetAttributeDefinition(name), values);

        public void RemoveAttributeValue(IAttributeDefinition attribdef, object value) => Multi(attribdef).RemoveValue(value);

        public void RemoveAttributeValues(IAttributeDefinition attribdef, IEnumerable values)
        {
            foreach (var value in values)
                RemoveAttributeValue(attribdef, value);
        }

        /// <summary>
        /// Makes every pending change the value read, as after a successful save.
        /// </summary>
        public void AcceptChanges()
        {
            foreach (var attribute in _attributes.Values)
                attribute.AcceptChanges();
        }

        /// <summary>
        /// Gives the attribute the value read from the store, without marking it changed.
        /// </summary>
        internal void LoadAttributeValue(IAttributeDefinition attribdef, object value)
        {
            // A multi-valued attribute expects an ICollection here.
            Ensure(attribdef).Load(value);
        }

        private Core.Contract.Attribute Loaded(IAttributeDefinition attribdef)
        {
            // Reading never creates an attribute, so a value that was neither selected nor set
            // throws instead of reading as empty.
            if (!_attributes.TryGetValue(attribdef, out var attribute))
                throw new MetaException("Attribute not selected on " + Oid.Token, attribdef.Token);
            return attribute;
        }

        private Core.Contract.Attribute Ensure(IAttributeDefinition attribdef)
        {
            if (!_attributes.TryGetValue(attribdef, out var attribute))
            {
                // The subclass decides between single- and multi-valued attributes.
                attribute = BuildAttribute(attribdef);
                _attributes.Add(attribdef, attribute);
            }
            return attribute;
        }

        private Core.Contract.MultiValueAttribute Multi(IAttributeDefinition attribdef)
        {
            if (Ensure(attribdef) is Core.Contract.MultiValueAttribute multi)
                return multi;
            throw new MetaException("Attribute is not multi-valued", attribdef.Token);
        }
    }

    public class StandardAsset : Asset
    {
        public StandardAsset(IAssetType assettype) : base(assettype, Oid.Null)
        {
        }

        public StandardAsset(IAssetType assettype, Oid oid) : base(assettype, oid)
        {
        }

        public StandardAsset(Oid oid) : base(oid.AssetType, oid)
        {
        }

        protected StandardAsset(StandardAsset other) : base(other)
        {
        }

        protected override Core.Contract.Attribute BuildAttribute(IAttributeDefinition attribdef)
        {
            // The definition's IsMultivalue flag alone chooses the attribute class.
            if (attribdef.IsMultivalue)
                return new Core.Contract.MultiValueAttribute(attribdef, this);
            return new Core.Contract.SingleValueAttribute(attribdef, this);
        }

        public override Asset Clone() => new StandardAsset(this);
    }

    public interface IAttribute
    {
        IAttributeDefinition Definition { get; }

        /// <summary>
        /// The current value: the pending one if set, else the one read. A multi-value attribute
        /// gives its list.
        /// </summary>
        object Value { get; }
        IList Values { get; }
        object NewValue { get; }
        IList AddedValues { get; }
        IList RemovedValues { get; }
        IList AssignedValues { get; }
        bool HasChanged { get; }
        bool HasAssigned { get; }
    }
}

namespace ElviRa.Core.Contract
{
    public abstract class Attribute : IAttribute
    {
        private readonly IAttributeDefinition _definition;

        protected Attribute(IAttributeDefinition definition, Asset asset)
        {
            _definition = definition;
        }

        public IAttributeDefinition Definition => _definition;

        public abstract object Value { get; }
        public abstract IList Values { get; }
        public abstract object NewValue { get; }
        public abstract IList AddedValues { get; }
        public abstract IList RemovedValues { get; }
        public abstract IList AssignedValues { get; }
        public abstract bool HasChanged { get; }
        public abstract bool HasAssigned { get; }

        public abstract Attribute Clone(Asset newAsset);

        internal abstract void SetValue(object value);

        /// <summary>
        /// Sets the value without the checks SetValue may make.
        /// </summary>
        internal abstract void ForceValue(object value);

        internal abstract void Load(object value);

        internal abstract void AcceptChanges();
    }

    public class SingleValueAttribute : Attribute
    {
        /// <summary>
        /// A private marker, so a pending null can be told apart from no pending value.
        /// </summary>
        private static readonly object NotSet = new object();

        private object _value;
        protected object _newvalue = NotSet;

        internal SingleValueAttribute(IAttributeDefinition def, Asset asset) : base(def, asset)
        {
            // A relation starts at Oid.Null and any other type at DB.Null, so an attribute created
            // only to be set reads as empty rather than null.
            _value = def.AttributeType == AttributeType.Relation ? Oid.Null : (object)DB.Null;
        }

        protected SingleValueAttribute(SingleValueAttribute other, Asset newAsset) : base(other.Definition, newAsset)
        {
            _value = other._value;
            _newvalue = other._newvalue;
        }

        private bool HasNewValue => !ReferenceEquals(_newvalue, NotSet);

        public override object Value => HasNewValue ? _newvalue : _value;

        public override IList Values => new ArrayList { Value };

        /// <summary>
        /// Null both when nothing is pending and when null is pending; HasChanged tells them apart
        /// only when the pending value differs.
        /// </summary>
        public override object NewValue => HasNewValue ? _newvalue : null;

        public override IList AddedValues => new ArrayList();

        public override IList RemovedValues => new ArrayList();

        public override IList AssignedValues => new ArrayList();

        /// <summary>
        /// Setting the value that was read leaves HasChanged false, since the two are compared with
        /// Equals.
        /// </summary>
        public override bool HasChanged => HasNewValue && !Equals(_newvalue, _value);

        public override bool HasAssigned => false;

        /// <summary>
        /// The clone shares the value objects; only the references are copied.
        /// </summary>
        public override Attribute Clone(Asset newAsset) => new SingleValueAttribute(this, newAsset);

        public override string ToString() => Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture);

        internal override void SetValue(object value)
        {
            _newvalue = Definition.Coerce(value);
        }

        internal override void ForceValue(object value)
        {
            _newvalue = Definition.Coerce(value);
        }

        internal override void Load(object value)
        {
            _value = value;
            // A load discards any pending value.
            _newvalue = NotSet;
        }

        internal override void AcceptChanges()
        {
            // Without a pending value, the read value stays.
            if (HasNewValue)
                _value = _newvalue;
            _newvalue = NotSet;
        }
    }

    /// <summary>
    /// Values read plus pending additions and removals; setting the whole list assigns it.
    /// </summary>
    public class MultiValueAttribute : Attribute
    {
        /// <summary>
        /// _values holds what was read; _added and _removed are pending changes to it, and
        /// _assigned, when not null, replaces the whole list.
        /// </summary>
        private readonly ArrayList _values = new ArrayList();
        private readonly ArrayList _added = new ArrayList();
        private readonly ArrayList _removed = new ArrayList();
        private ArrayList _assigned;

        internal MultiValueAttribute(IAttributeDefinition def, Asset asset) : base(def, asset)
        {
        }

        protected MultiValueAttribute(MultiValueAttribute other, Asset newAsset) : base(other.Definition, newAsset)
        {
            _values.AddRange(other._values);
            _added.AddRange(other._added);
            _removed.AddRange(other._removed);
            _assigned = other._assigned == null ? null : new ArrayList(other._assigned);
        }

        public override object Value => Values;

        public override IList Values
        {
            get
            {
                // An assigned list wins over the read, added and removed values.
                if (_assigned != null)
                    return ArrayList.ReadOnly(new ArrayList(_assigned));
                // For example, read [A, B] with B removed and C added gives [A, C].
                // ArrayList.Remove drops only the first equal item.
                var result = new ArrayList(_values);
                foreach (var value in _removed)
                    result.Remove(value);
                result.AddRange(_added);
                // The result is a fresh copy behind a read-only wrapper, so callers cannot change
                // the internal lists.
                return ArrayList.ReadOnly(result);
            }
        }

        public override object NewValue => Values;

        /// <summary>
        /// A read-only view of the live list, not a copy, so it shows later changes.
        /// </summary>
        public override IList AddedValues => ArrayList.ReadOnly(_added);

        public override IList RemovedValues => ArrayList.ReadOnly(_removed);

        public override IList AssignedValues => _assigned == null ? new ArrayList() : ArrayList.ReadOnly(_assigned);

        public override bool HasChanged => _assigned != null || _added.Count > 0 || _removed.Count > 0;

        public override bool HasAssigned => _assigned != null;

        public override Attribute Clone(Asset newAsset) => new MultiValueAttribute(this, newAsset);

        /// <summary>
        /// The values, in order, separated by commas.
        /// </summary>
        public override string ToString() => string.Join(",", Values.Cast<object>().Select(value => Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)));

        internal void AddValue(object value)
        {
            value = Definition.Coerce(value);
            // Adding a value that was pending removal only cancels the removal, and a value
            // already read or added is not added twice.
            if (_removed.Contains(value))
                _removed.Remove(value);
            else if (!_values.Contains(value) && !_added.Contains(value))
                _added.Add(value);
        }

        internal void RemoveValue(object value)
        {
            // Removing a pending addition only cancels it.
            value = Definition.Coerce(value);
            // A removal is kept even when the values were not read, so it reaches the save.
            if (_added.Contains(value))
                _added.Remove(value);
            else if (!_removed.Contains(value))
                _removed.Add(value);
        }

        internal override void SetValue(object value)
        {
            _assigned = new ArrayList();
            // A value that is not enumerable, null included, is assigned as a one-item list. Each
            // item is coerced.
            foreach (var item in value as IEnumerable ?? new[] { value })
                _assigned.Add(Definition.Coerce(item));
        }

        internal override void ForceValue(object value) => SetValue(value);

        internal override void Load(object value)
        {
            _values.Clear();
            _values.AddRange((ICollection)value);
            _added.Clear();
            _removed.Clear();
            _assigned = null;
        }

        internal override void AcceptChanges()
        {
            // Values is read before the lists are cleared, because it is worked out from them.
            var current = Values;
            _values.Clear();
            _values.AddRange(current);
            _added.Clear();
            _removed.Clear();
            _assigned = null;
        }
    }
}
