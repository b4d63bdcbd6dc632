/*
 * Base class for code that describes entity types. It builds TypeDef and property entities in its
 * own entity space, creating each on first request and returning the existing one afterwards.
 * Types are keyed by full name, and properties by the owning type's ID plus the property name.
 * Each new property is attached to its type through Owner. The IEntity interface gets a single
 * TypeDef kept outside that space.
 */
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator
{
    public abstract class TypeDefBuilder : EntityInfoProvider, ITypeDefProvider
    {
        private static readonly ImplementationMap _implMap = new ImplementationMap(typeof(TypeDef).Assembly);
        private readonly IEntitySpace _space = new EntitySpace(_implMap);
        private TypeDef _iEntityTypeDef;

        private TypeDef IEntityTypeDef
        {
            get
            {
                if (_iEntityTypeDef == null)
                    _iEntityTypeDef = ((IEntitySpace)new EntitySpace(_implMap)).New<TypeDef>(typeof (IEntity).FullName);
                return _iEntityTypeDef;
            }
        }

        #region Entity creation

        protected TypeDef GetType(string name, string fullname)
        {
            if (typeof(IEntity).Name == name && typeof(IEntity).FullName == fullname)
                return IEntityTypeDef;

            // Existing types are returned as they are, so a later call with a different name does
            // not rename them.
            if (_space.Exists<TypeDef>(fullname))
                return _space.Get<TypeDef>(fullname);

            var typ = _space.New<TypeDef>(fullname);
            typ.Name = name;
            return typ;
        }

        private T GetProperty<T>(TypeDef type, string name) where T : PropDef
        {
            // Example: type ID "Ns.Person" and name "Age" give "Ns.Person.Age".
            string propDefId = type.ID + "." + name;
            if (_space.Exists<T>(propDefId))
                return _space.Get<T>(propDefId);

            var property = _space.New<T>(propDefId);
            // Name is set before Owner, so the type's Properties index receives the property under
            // its final key.
            property.Name = name;
            property.Owner = type;

            return property;
        }

        protected SimplePropDef GetSimpleProperty(TypeDef type, string name)
        {
            return GetProperty<SimplePropDef>(type, name);
        }

        protected ValueVectorPropDef GetValueVectorProperty(TypeDef type, string name)
        {
            return GetProperty<ValueVectorPropDef>(type, name);
        }

        protected EntityPropDef GetEntityProperty(TypeDef type, string name)
        {
            return GetProperty<EntityPropDef>(type, name);
        }

        protected EntityIndexPropDef GetEntityIndexProperty(TypeDef type, string name)
        {
            return GetProperty<EntityIndexPropDef>(type, name);
        }

        protected EntityVectorPropDef GetEntityVectorProperty(TypeDef type, string name)
        {
            return GetProperty<EntityVectorPropDef>(type, name);
        }

        #endregion Entity creation

        protected static PropDef ResolveProperty(TypeDef typeRef, string property)
        {
            PropDef propDef = typeRef.Properties[property];
            if (propDef == null)
            {
                // Only direct bases are searched, in list order, and the first match wins; bases
                // of bases are not visited.
                foreach (TypeDef baseTypeRef in typeRef.Bases)
                {
                    propDef = baseTypeRef.Properties[property];
                    if (propDef != null)
                        break;
                }
            }
            return propDef;
        }

        public IEntitySpace EntitySpace => _space;
    }
}
