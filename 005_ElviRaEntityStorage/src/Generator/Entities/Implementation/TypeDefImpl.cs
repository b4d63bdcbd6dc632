/*
 * Defines the entities that describe types and their properties: a TypeDef with base types,
 * shorthand properties and a name-keyed Properties index, plus several kinds of property
 * definition. Every setter returns early when the new value equals the old one, and otherwise
 * stores it and calls AnnounceChanged. Two-sided links are kept in step from either end: a
 * property's Owner matches the TypeDef whose Properties holds it, an index property's Key matches
 * the SimplePropDef whose Indexes lists it, and Reciprocal partners point at each other. Each
 * public setter tells the old partner to drop the link and the new partner to add it. The explicit
 * interface methods (AddTo…, RemoveFrom…) update only their own side, so they do not call back
 * into the partner that invoked them. Renames raise NameChange in a Validate phase and then a
 * Commit phase, and the owning Properties index listens to that event.
 */
using System;
using System.Collections.Generic;
using ElviRa.EntityStorage.Impl;

namespace ElviRa.EntityStorage.Generator.Entities.Implementation
{
    /// <summary>
    /// Describes one type with three plain text fields and three collections of other entities;
    /// only Properties links back to its members.
    /// </summary>
    [ImplementsEntity(typeof(TypeDef))]
    internal sealed class TypeDefImpl : EntityImpl<TypeDef>, TypeDef, IEntity, ITypeDef
    {
        /// <summary>
        /// All three collections are built here with this entity as their owning side, so the
        /// Bases, ShortHand and Properties getters never return null.
        /// </summary>
        public TypeDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
            _Bases = new BasesVector(this, repository);
            _ShortHand = new ShortHandVector(this, repository);
            _Properties = new PropertiesIndex(this, repository);
        }

        /// <summary>
        /// Ordered list of base TypeDefs. Connect and Disconnect are empty, so adding or removing a
        /// base changes nothing on the base itself. ResolveProperty in TypeDefBuilder searches this
        /// list one level deep.
        /// </summary>
        private sealed class BasesVector : EntityVector<TypeDef, TypeDef>
        {
            public BasesVector(TypeDef thisEntity, IEntityRepository repository) : base(thisEntity, repository)
            {
            }

            protected override void Connect(TypeDef value)
            {
            }

            protected override void Disconnect(TypeDef value)
            {
            }
        }

        /// <summary>
        /// Ordered list of PropDefs with no back-link: unlike Properties, putting a property here
        /// leaves its Owner untouched.
        /// </summary>
        private sealed class ShortHandVector : EntityVector<TypeDef, PropDef>
        {
            public ShortHandVector(TypeDef thisEntity, IEntityRepository repository) : base(thisEntity, repository)
            {
            }

            protected override void Connect(PropDef value)
            {
            }

            protected override void Disconnect(PropDef value)
            {
            }
        }

        /// <summary>
        /// Properties are keyed by the string GetKey returns, which is each PropDef's Name. This is
        /// the owning side of the Owner relation: Connect and Disconnect keep the property's Owner
        /// field and its rename subscription in step with membership.
        /// </summary>
        private sealed class PropertiesIndex : EntityIndex<TypeDef, PropDef, string>
        {
            public PropertiesIndex(TypeDef thisEntity, IEntityRepository repository)
                : base(thisEntity, repository)
            {
            }

            /// <summary>
            /// AddToOwner points the property at this TypeDef, first pulling it out of any previous
            /// owner's index. The NameChange subscription then lets the index follow later renames.
            /// </summary>
            protected override void Connect(PropDef value)
            {
                ((IPropDef)value).AddToOwner(_thisEntity);
                ((IPropDef)value).NameChange += OnKeyChange;
            }

            /// <summary>
            /// RemoveFromOwner clears the property's Owner only if it still names this TypeDef, so
            /// a property already moved to another owner keeps that owner. The rename handler is
            /// detached either way.
            /// </summary>
            protected override void Disconnect(PropDef value)
            {
                ((IPropDef)value).RemoveFromOwner(_thisEntity);
                ((IPropDef)value).NameChange -= OnKeyChange;
            }

            /// <summary>
            /// The key is read live from Name, so a rename changes the key the property sits under;
            /// that is why Connect subscribes OnKeyChange to NameChange.
            /// </summary>
            protected override string GetKey(PropDef value)
            {
                return value.Name;
            }
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                // Strings compare by value here, so assigning an equal string is a no-op and
                // announces nothing.
                if (value == _Name) return;
                _Name = value;

            // AnnounceChanged runs only after the new value is stored, and only when the value
            // actually differed.
            AnnounceChanged();

            }
        }

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private readonly BasesVector _Bases;

        public Vector<TypeDef> Bases
        {
            get
            {
                return _Bases;
            }
        }

        private readonly ShortHandVector _ShortHand;

        public Vector<PropDef> ShortHand
        {
            get
            {
                return _ShortHand;
            }
        }

        /// <summary>
        /// Returned by Properties. AddToProperties and RemoveFromProperties also use it directly
        /// for the raw operations that bypass Connect and Disconnect.
        /// </summary>
        private PropertiesIndex _Properties;

        /// <summary>
        /// Callers look up by name, for example Properties["Age"]. ResolveProperty treats a null
        /// result as not found.
        /// </summary>
        public Index<PropDef, string> Properties
        {
            get
            {
                return _Properties;
            }
        }

        /// <summary>
        /// Called from a property's Owner setter; the raw add does not call Connect again, because
        /// the Owner is already set, so it subscribes to renames itself.
        /// </summary>
        void ITypeDef.AddToProperties(PropDef value)
        {
            // Example: with p owned by t1, p.Owner = t2 first calls t1's RemoveFromProperties and
            // then this method on t2, leaving p only in t2's index.
            _Properties.AddRaw(value);
            ((IPropDef)value).NameChange += _Properties.OnKeyChange;
        }

        /// <summary>
        /// Raw removal skips Disconnect, so the property's Owner, already changed by the caller, is
        /// left as is; only the rename subscription is dropped.
        /// </summary>
        void ITypeDef.RemoveFromProperties(PropDef value)
        {
            // Connect and AddToProperties both attach this same delegate, so this unsubscription
            // undoes whichever of them added it.
            _Properties.RemoveRaw(value);
            ((IPropDef)value).NameChange -= _Properties.OnKeyChange;
        }
    }

    /// <summary>
    /// Basic property definition. Its Owner field and the owner's Properties index mirror each
    /// other. The public Owner setter updates both sides, while AddToOwner and RemoveFromOwner
    /// change only this field, because the index itself is the caller.
    /// </summary>
    [ImplementsEntity(typeof(PropDef))]
    internal sealed class PropDefImpl : EntityImpl<PropDef>, PropDef, IEntity, IPropDef
    {
        public PropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                if (value == _Name) return;
                // The old value is kept so handlers in both phases receive the same old and new
                // pair, for example ("Age", "Years").
                var __oldValue = _Name;
                // Validate fires while _Name still holds the old value. If a handler throws, the
                // assignment, the Commit call and AnnounceChanged are all skipped.
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                // Commit fires after the field holds the new value, so a handler reading Name at
                // this point sees the new key.
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        /// <summary>
        /// The owning TypeDef's Properties index subscribes here, through Connect or
        /// AddToProperties, and unsubscribes when the property leaves it.
        /// </summary>
        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                // Entities compare by reference here, so setting the current owner again does
                // nothing, including null to null.
                if (value == _Owner) return;
                // The old owner's raw removal drops this property from that index and unhooks the
                // rename handler without calling back into this setter.
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                // The new owner's raw add inserts the property under its current Name and hooks
                // renames. Setting null stops after the removal and leaves the property ownerless.
                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect when the property is put into value's index. It
        /// removes the property from any previous owner's index but does not call AddToProperties
        /// on value, because that index is already inserting it. Example: p owned by t1 and added
        /// to t2.Properties ends with _Owner = t2 and p gone from t1's index.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        /// <summary>
        /// Clears the link only when value is the current owner, so a stale disconnect from an
        /// index the property has already left cannot erase its newer owner.
        /// </summary>
        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Property definition with a value Type and a list of EntityIndexPropDefs whose Key is this
    /// property. It also has the same Owner, name and text members as PropDefImpl.
    /// </summary>
    [ImplementsEntity(typeof(SimplePropDef))]
    internal sealed class SimplePropDefImpl : EntityImpl<SimplePropDef>, SimplePropDef, PropDef, IEntity, ISimplePropDef, IPropDef
    {
        public SimplePropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
            // Indexes is created with this entity as the key side, so its Connect can point each
            // added index property back here.
            _Indexes = new IndexesVector(this, repository);
        }

        /// <summary>
        /// Owning side of the Key relation. Adding an EntityIndexPropDef sets its Key to this
        /// property, and removing one clears its Key if it still points here.
        /// </summary>
        private sealed class IndexesVector : EntityVector<SimplePropDef, EntityIndexPropDef>
        {
            public IndexesVector(SimplePropDef thisEntity, IEntityRepository repository) : base(thisEntity, repository)
            {
            }

            /// <summary>
            /// AddToKey first takes the index property out of its previous key's Indexes, so it
            /// does not stay listed under the old key.
            /// </summary>
            protected override void Connect(EntityIndexPropDef value)
            {
                ((IEntityIndexPropDef)value).AddToKey(_thisEntity);
            }

            protected override void Disconnect(EntityIndexPropDef value)
            {
                ((IEntityIndexPropDef)value).RemoveFromKey(_thisEntity);
            }
        }

        private readonly IndexesVector _Indexes;
        public Vector<EntityIndexPropDef> Indexes
        {
            get
            {
                return _Indexes;
            }
        }

        /// <summary>
        /// Called by EntityIndexPropDefImpl's Key setter after that setter has already stored this
        /// property as its key. It uses the collection's ordinary Add, not a raw add. If that Add
        /// runs Connect, AddToKey finds _Key already equal to this property and changes nothing.
        /// </summary>
        void ISimplePropDef.AddToIndexes(EntityIndexPropDef value)
        {
            ((ICollection<EntityIndexPropDef>)_Indexes).Add(value);
        }

        /// <summary>
        /// Called by the Key setter before it reassigns _Key. If Remove runs Disconnect,
        /// RemoveFromKey nulls the old key, and the setter overwrites it straight after.
        /// </summary>
        void ISimplePropDef.RemoveFromIndexes(EntityIndexPropDef value)
        {
            ((ICollection<EntityIndexPropDef>)_Indexes).Remove(value);
        }

        private Type _ValueType;

        public Type ValueType
        {
            get
            {
                return _ValueType;
            }
            set
            {
                // Type values compare with Type's equality operator, so reassigning the same Type
                // is ignored.
                if (value == _ValueType) return;
                _ValueType = value;

            AnnounceChanged();

            }
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                // Same two-phase rename as PropDefImpl: an exception from a Validate handler
                // leaves the old name in place.
                if (value == _Name) return;
                var __oldValue = _Name;
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                // Same two-sided Owner link as PropDefImpl: raw removal from the old owner, then
                // raw add to the new one.
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect. It leaves the old owner's index but does not
        /// re-add itself to value.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Property definition with a SimplePropDef Key, an IndexedEntityType and a Reciprocal. Key and
    /// Reciprocal are two-sided links, while IndexedEntityType is a plain reference.
    /// </summary>
    [ImplementsEntity(typeof(EntityIndexPropDef))]
    internal sealed class EntityIndexPropDefImpl : EntityImpl<EntityIndexPropDef>, EntityIndexPropDef, ReciprocatingPropDef, PropDef, IEntity, IEntityIndexPropDef, IReciprocatingPropDef, IPropDef
    {
        public EntityIndexPropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private SimplePropDef _Key;

        public SimplePropDef Key
        {
            get
            {
                return _Key;
            }
            set
            {
                if (value == _Key) return;
                // An existing key is told first, so this property leaves that key's Indexes before
                // joining the new key's list.
                if (_Key != null)
                    ((ISimplePropDef)_Key).RemoveFromIndexes(this);

                _Key = value;

                // Example: moving from key k1 to k2 removes this from k1.Indexes, stores k2, then
                // adds this to k2.Indexes. Setting null performs only the removal.
                if (_Key != null)
                    ((ISimplePropDef)_Key).AddToIndexes(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from the Indexes vector's Connect on value. It updates only this field and the
        /// old key's list, because value's list is already adding this property.
        /// </summary>
        void IEntityIndexPropDef.AddToKey(SimplePropDef value)
        {
            if (_Key != value)
            {
                if (_Key != null)
                    ((ISimplePropDef)_Key).RemoveFromIndexes(this);

                _Key = value;
            }
        }

        /// <summary>
        /// Clears the key only if value is still the current key, so removal from an old key's list
        /// cannot wipe a newer key.
        /// </summary>
        void IEntityIndexPropDef.RemoveFromKey(SimplePropDef value)
        {
            if (_Key == value)
                _Key = null;
        }

        private TypeDef _IndexedEntityType;

        public TypeDef IndexedEntityType
        {
            get
            {
                return _IndexedEntityType;
            }
            set
            {
                if (value == _IndexedEntityType) return;
                // Plain reference with no back-link, so setting it affects no other entity.
                _IndexedEntityType = value;

            AnnounceChanged();

            }
        }

        private ReciprocatingPropDef _Reciprocal;

        /// <summary>
        /// One-to-one pairing between two ReciprocatingPropDefs, kept symmetric from either end.
        /// </summary>
        public ReciprocatingPropDef Reciprocal
        {
            get
            {
                return _Reciprocal;
            }
            set
            {
                if (value == _Reciprocal) return;
                // The old partner drops its link back to this property, but only if that link
                // still points here.
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;

                // Example: A.Reciprocal = B while B is paired with C. A stores B, then
                // B.AddToReciprocal(A) makes C drop B and points B at A. A and B end up paired,
                // and C has no partner.
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).AddToReciprocal(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Called by the partner's setter after the partner already points here. It breaks this
        /// entity's previous pairing on the other side, then records value without calling value
        /// back.
        /// </summary>
        void IReciprocatingPropDef.AddToReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal != value)
            {
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;
            }
        }

        void IReciprocatingPropDef.RemoveFromReciprocal(ReciprocatingPropDef value)
        {
            // The guard keeps a stale removal from clearing a newer partner.
            if (_Reciprocal == value)
                _Reciprocal = null;
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                if (value == _Name) return;
                var __oldValue = _Name;
                // Same Validate-then-Commit rename as the other property definitions.
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect; updates this side and the previous owner's index
        /// only.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Property definition whose only extra data is a contained value Type; apart from that it has
    /// just the shared Owner, name and text members.
    /// </summary>
    [ImplementsEntity(typeof(ValueVectorPropDef))]
    internal sealed class ValueVectorPropDefImpl : EntityImpl<ValueVectorPropDef>, ValueVectorPropDef, PropDef, IEntity, IValueVectorPropDef, IPropDef
    {
        public ValueVectorPropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private Type _ContainedType;

        public Type ContainedType
        {
            get
            {
                return _ContainedType;
            }
            set
            {
                if (value == _ContainedType) return;
                // No other entity is told about this value; only AnnounceChanged follows.
                _ContainedType = value;

            AnnounceChanged();

            }
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                if (value == _Name) return;
                var __oldValue = _Name;
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                // Reference comparison; reassigning the current owner does not touch either index.
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect; the index adding the property needs no call back
        /// from here.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Reciprocating property definition with no extra data, using the same symmetric Reciprocal
    /// pairing as EntityIndexPropDefImpl.
    /// </summary>
    [ImplementsEntity(typeof(ReciprocatingPropDef))]
    internal sealed class ReciprocatingPropDefImpl : EntityImpl<ReciprocatingPropDef>, ReciprocatingPropDef, PropDef, IEntity, IReciprocatingPropDef, IPropDef
    {
        public ReciprocatingPropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private ReciprocatingPropDef _Reciprocal;

        public ReciprocatingPropDef Reciprocal
        {
            get
            {
                return _Reciprocal;
            }
            set
            {
                if (value == _Reciprocal) return;
                // The old partner clears its link to this property before the new partner is set.
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;

                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).AddToReciprocal(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Breaks this property's previous pairing, then records value without calling value back.
        /// </summary>
        void IReciprocatingPropDef.AddToReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal != value)
            {
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;
            }
        }

        void IReciprocatingPropDef.RemoveFromReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal == value)
                _Reciprocal = null;
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                if (value == _Name) return;
                var __oldValue = _Name;
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                // Same two-sided Owner handling as PropDefImpl.
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Property definition referring to a RelatedType, plus the symmetric Reciprocal pairing.
    /// RelatedType itself is a plain reference with no back-link.
    /// </summary>
    [ImplementsEntity(typeof(EntityPropDef))]
    internal sealed class EntityPropDefImpl : EntityImpl<EntityPropDef>, EntityPropDef, ReciprocatingPropDef, PropDef, IEntity, IEntityPropDef, IReciprocatingPropDef, IPropDef
    {
        public EntityPropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private TypeDef _RelatedType;

        public TypeDef RelatedType
        {
            get
            {
                return _RelatedType;
            }
            set
            {
                if (value == _RelatedType) return;
                // Stored without notifying the related type.
                _RelatedType = value;

            AnnounceChanged();

            }
        }

        private ReciprocatingPropDef _Reciprocal;

        public ReciprocatingPropDef Reciprocal
        {
            get
            {
                return _Reciprocal;
            }
            set
            {
                if (value == _Reciprocal) return;
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;

                // The new partner is told last; its AddToReciprocal breaks any pairing it had with
                // a third property.
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).AddToReciprocal(this);

            AnnounceChanged();

            }
        }


        void IReciprocatingPropDef.AddToReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal != value)
            {
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;
            }
        }

        void IReciprocatingPropDef.RemoveFromReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal == value)
                _Reciprocal = null;
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                // Same Validate-then-Commit rename as the other property definitions.
                if (value == _Name) return;
                var __oldValue = _Name;
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect; updates this side and the previous owner's index
        /// only.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            if (_Owner == value)
                _Owner = null;
        }
    }

    /// <summary>
    /// Same shape as EntityPropDefImpl, with ContainedEntityType as the plain type reference.
    /// </summary>
    [ImplementsEntity(typeof(EntityVectorPropDef))]
    internal sealed class EntityVectorPropDefImpl : EntityImpl<EntityVectorPropDef>, EntityVectorPropDef, ReciprocatingPropDef, PropDef, IEntity, IEntityVectorPropDef, IReciprocatingPropDef, IPropDef
    {
        public EntityVectorPropDefImpl(string id, IEntityRepository repository) : base(id, repository)
        {
        }

        private TypeDef _ContainedEntityType;

        public TypeDef ContainedEntityType
        {
            get
            {
                return _ContainedEntityType;
            }
            set
            {
                if (value == _ContainedEntityType) return;
                // Plain reference with no back-link; only AnnounceChanged follows.
                _ContainedEntityType = value;

            AnnounceChanged();

            }
        }

        private ReciprocatingPropDef _Reciprocal;

        public ReciprocatingPropDef Reciprocal
        {
            get
            {
                return _Reciprocal;
            }
            set
            {
                if (value == _Reciprocal) return;
                // As in the other reciprocating properties, the old partner is released before the
                // new one is set.
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;

                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).AddToReciprocal(this);

            AnnounceChanged();

            }
        }


        void IReciprocatingPropDef.AddToReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal != value)
            {
                if (_Reciprocal != null)
                    ((IReciprocatingPropDef)_Reciprocal).RemoveFromReciprocal(this);

                _Reciprocal = value;
            }
        }

        void IReciprocatingPropDef.RemoveFromReciprocal(ReciprocatingPropDef value)
        {
            if (_Reciprocal == value)
                _Reciprocal = null;
        }

        private string _Name;

        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                if (value == _Name) return;
                var __oldValue = _Name;
                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Validate);

                _Name = value;

                if (NameChange != null)
                    NameChange(this, __oldValue, value, ChangePhase.Commit);

            AnnounceChanged();

            }
        }

        public event KeyChange<string> NameChange;

        private string _Description;

        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                if (value == _Description) return;
                _Description = value;

            AnnounceChanged();

            }
        }

        private string _Category;

        public string Category
        {
            get
            {
                return _Category;
            }
            set
            {
                if (value == _Category) return;
                _Category = value;

            AnnounceChanged();

            }
        }

        private TypeDef _Owner;

        public TypeDef Owner
        {
            get
            {
                return _Owner;
            }
            set
            {
                // Reference comparison; when the owner changes, the old owner's raw removal and
                // the new owner's raw add keep both indexes in step.
                if (value == _Owner) return;
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;

                if (_Owner != null)
                    ((ITypeDef)_Owner).AddToProperties(this);

            AnnounceChanged();

            }
        }


        /// <summary>
        /// Reached from PropertiesIndex.Connect; leaves any old owner's index without re-adding
        /// itself to value.
        /// </summary>
        void IPropDef.AddToOwner(TypeDef value)
        {
            if (_Owner != value)
            {
                if (_Owner != null)
                    ((ITypeDef)_Owner).RemoveFromProperties(this);

                _Owner = value;
            }
        }

        void IPropDef.RemoveFromOwner(TypeDef value)
        {
            // Clears the owner only when value is still the owner.
            if (_Owner == value)
                _Owner = null;
        }
    }
}
