/*
 * Builds type definitions from reflected .NET types, taking only entity types that carry
 * EntityAttribute on the type itself. A first pass records each such type's entity bases, its
 * properties classified as vector, index, entity or simple, and its description, category and
 * shorthand attributes. A second pass then links reciprocal properties, after every marked type
 * has been through the first pass. Both passes reach definitions through the inherited lookup by
 * type name and full name.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator
{
	public class BuilderFromReflection : TypeDefBuilder
	{
		public BuilderFromReflection(CSInterfaceReader reader)
		{
			foreach (Type type in reader.Types)
				if (EntityInfoProvider.IsEntityType(type) && IsMarkedEntity(type))
				{
					ProcessBases(type);
					ProcessProperties(type);
					// Attributes come after properties, so shorthand names are resolved against a
					// definition whose own properties are already recorded.
					ProcessAttributes(type);
				}
			// Running reciprocals in a second loop means the other side, even on a type listed
			// later in reader.Types, has already been through ProcessProperties.
			foreach (Type type in reader.Types)
				if (EntityInfoProvider.IsEntityType(type) && IsMarkedEntity(type))
					ProcessReciprocals(type);
		}

		private TypeDef GetType(Type type)
		{
			// Looks the definition up by the reflected type's short name and full name through the
			// inherited overload.
			return GetType(type.Name, type.FullName);
		}

		private static bool IsMarkedEntity(ICustomAttributeProvider type)
		{
			// Passing false means only an EntityAttribute declared on the type itself counts, not
			// one reached through inheritance.
			return type.GetCustomAttributes(typeof (EntityAttribute), false).Length != 0;
		}

		private void ProcessAttributes(Type type)
		{
			TypeDef typeRef = GetType(type);
			// A later attribute of the same kind overwrites Description or Category; each
			// ShortHand attribute appends its named properties, resolved on this definition.
			foreach (Attribute attribute in type.GetCustomAttributes(true))
				if (attribute is DescriptionAttribute)
					typeRef.Description = ((DescriptionAttribute)attribute).Description;
				else if (attribute is CategoryAttribute)
					typeRef.Category = ((CategoryAttribute)attribute).Category;
				else if (attribute is ShortHandAttribute)
					foreach (String propertyName in ((ShortHandAttribute)attribute).Properties)
						typeRef.ShortHand.Add(ResolveProperty(typeRef, propertyName));
		}

		private void ProcessBases(Type type)
		{
			TypeDef typeRef = GetType(type);
			// For an interface, GetInterfaces returns every inherited interface, not just direct
			// ones, so bases hold all entity ancestors: with IC : IB and IB : IA, IC gets both IB
			// and IA. IEntity itself is left out.
			foreach (Type interfaceType in type.GetInterfaces())
				if (EntityInfoProvider.IsEntityType(interfaceType) && interfaceType != typeof(IEntity))
					typeRef.Bases.Add(GetType(interfaceType));
		}

		private void ProcessProperties(Type type)
		{
			TypeDef typeRef = GetType(type);
			// For an interface, GetProperties returns only the properties it declares, not those
			// of inherited interfaces, so each property is recorded on the type that declares it.
			foreach (PropertyInfo property in type.GetProperties())
			{
				Type propertyType = property.PropertyType;
				// Vector is tested before index and entity; anything unmatched becomes a simple
				// property holding its raw .NET type.
				if (EntityInfoProvider.IsVectorType(propertyType))
					ProcessVectorProperty(typeRef, property);
				else if (EntityInfoProvider.IsIndexType(propertyType))
					ProcessIndexProperty(typeRef, property);
				else if (EntityInfoProvider.IsEntityType(propertyType))
					ProcessEntityProperty(typeRef, property);
				else ProcessSimpleProperty(typeRef, property);
				// The branch above has just recorded the property under its name, so this lookup
				// finds that definition.
				PropDef propRef = typeRef.Properties[property.Name];
				// Apply any attributes to the property definition.
				foreach (Attribute attribute in property.GetCustomAttributes(true))
					if (attribute is DescriptionAttribute)
						propRef.Description = ((DescriptionAttribute)attribute).Description;
					else if (attribute is CategoryAttribute)
						propRef.Category = ((CategoryAttribute)attribute).Category;
			}
		}

		private void ProcessVectorProperty(TypeDef typeRef, PropertyInfo property)
		{
			// An entity element type gives an entity vector pointing at the element's definition;
			// any other element type gives a value vector holding the raw .NET type.
			Type innerType = EntityInfoProvider.VectorPropertyType(property.PropertyType);
			if (EntityInfoProvider.IsEntityType(innerType))
				GetEntityVectorProperty(typeRef, property.Name).ContainedEntityType = GetType(innerType);
			else GetValueVectorProperty(typeRef, property.Name).ContainedType = innerType;
		}

		private void ProcessIndexProperty(TypeDef typeRef, PropertyInfo property)
		{
			EntityIndexPropDef propRef = GetEntityIndexProperty(typeRef, property.Name);
			// The key is taken as a simple property of the indexed entity's definition, under the
			// name EntityInfoProvider reads from this property.
			propRef.IndexedEntityType = GetType(EntityInfoProvider.IndexPropertyType(property.PropertyType));
			SimplePropDef keyRef = GetSimpleProperty(propRef.IndexedEntityType, EntityInfoProvider.IndexKeyPropertyName(property));
			propRef.Key = keyRef;
		}

		private void ProcessEntityProperty(TypeDef typeRef, PropertyInfo property)
		{
			GetEntityProperty(typeRef, property.Name).RelatedType = GetType(property.PropertyType);
		}

		private void ProcessSimpleProperty(TypeDef typeRef, PropertyInfo property)
		{
			GetSimpleProperty(typeRef, property.Name).ValueType = property.PropertyType;
		}

		/// <summary>
		/// For each property holding a vector of entities, an index or a single entity that names a
		/// reciprocal, finds that property on the related type by reflection, classifies its type,
		/// and sets this side's Reciprocal to the other side's definition. Only this side is
		/// assigned; the other side is linked when its own property names a reciprocal back. A
		/// reciprocal of any other kind leaves Reciprocal unset.
		/// </summary>
		private void ProcessReciprocals(Type type)
		{
			foreach (PropertyInfo property in type.GetProperties())
			{
				Type propertyType = property.PropertyType;
				if (EntityInfoProvider.IsVectorType(propertyType))
				{
					Type innerType = EntityInfoProvider.VectorPropertyType(propertyType);
					// Vectors of plain values take no reciprocal; for an entity vector the related
					// type is its element type.
					if (EntityInfoProvider.IsEntityType(innerType))
					{
						string reciprocalPropertyName = EntityInfoProvider.ReciprocalPropertyName(property);
						if (!string.IsNullOrEmpty(reciprocalPropertyName))
						{
							Type reciprocalType = innerType.GetProperty(reciprocalPropertyName).PropertyType;
							if (EntityInfoProvider.IsVectorType(reciprocalType))
							{
								// A vector reciprocal must hold entities; otherwise the definition
								// is rejected with an exception.
								if (EntityInfoProvider.IsEntityType(EntityInfoProvider.VectorPropertyType(reciprocalType)))
								{
									TypeDef thisTypeRef = GetType(type);
									EntityVectorPropDef thisPropRef = GetEntityVectorProperty(thisTypeRef, property.Name);

									TypeDef otherTypeRef = GetType(innerType);
									EntityVectorPropDef otherPropRef = GetEntityVectorProperty(otherTypeRef, reciprocalPropertyName);

									thisPropRef.Reciprocal = otherPropRef;
								}
								else throw new Exception(type.Name + "." + property.Name + " is marked with a reciprocal of " + reciprocalPropertyName + " but the reciprocal property is not a vector of entities");
							}
							else if (EntityInfoProvider.IsIndexType(reciprocalType))
							{
								TypeDef thisTypeRef = GetType(type);
								EntityVectorPropDef thisPropRef = GetEntityVectorProperty(thisTypeRef, property.Name);

								TypeDef otherTypeRef = GetType(innerType);
								EntityIndexPropDef otherPropRef = GetEntityIndexProperty(otherTypeRef, reciprocalPropertyName);

								thisPropRef.Reciprocal = otherPropRef;
							}
							else if (EntityInfoProvider.IsEntityType(reciprocalType))
							{
								TypeDef thisTypeRef = GetType(type);
								EntityVectorPropDef thisPropRef = GetEntityVectorProperty(thisTypeRef, property.Name);

								TypeDef otherTypeRef = GetType(innerType);
								EntityPropDef otherPropRef = GetEntityProperty(otherTypeRef, reciprocalPropertyName);

								thisPropRef.Reciprocal = otherPropRef;
							}
						}
					}
				}
				else if (EntityInfoProvider.IsIndexType(propertyType))
				{
					string reciprocalPropertyName = EntityInfoProvider.ReciprocalPropertyName(property);
					if (!string.IsNullOrEmpty(reciprocalPropertyName))
					{
						// For an index the related type is the indexed entity type, so the
						// reciprocal is looked up there.
						Type indexType = EntityInfoProvider.IndexPropertyType(propertyType);
						Type reciprocalType = indexType.GetProperty(reciprocalPropertyName).PropertyType;
						if (EntityInfoProvider.IsVectorType(reciprocalType))
						{
							TypeDef thisTypeRef = GetType(type);
							EntityIndexPropDef thisPropRef = GetEntityIndexProperty(thisTypeRef, property.Name);

							TypeDef otherTypeRef = GetType(indexType);
							EntityVectorPropDef otherPropRef = GetEntityVectorProperty(otherTypeRef, reciprocalPropertyName);

							thisPropRef.Reciprocal = otherPropRef;
						}
						else if (EntityInfoProvider.IsIndexType(reciprocalType))
						{
							TypeDef thisTypeRef = GetType(type);
							EntityIndexPropDef thisPropRef = GetEntityIndexProperty(thisTypeRef, property.Name);

							TypeDef otherTypeRef = GetType(indexType);
							EntityIndexPropDef otherPropRef = GetEntityIndexProperty(otherTypeRef, reciprocalPropertyName);

							thisPropRef.Reciprocal = otherPropRef;
						}
						else if (EntityInfoProvider.IsEntityType(reciprocalType))
						{
							TypeDef thisTypeRef = GetType(type);
							EntityIndexPropDef thisPropRef = GetEntityIndexProperty(thisTypeRef, property.Name);

							TypeDef otherTypeRef = GetType(indexType);
							EntityPropDef otherPropRef = GetEntityProperty(otherTypeRef, reciprocalPropertyName);

							thisPropRef.Reciprocal = otherPropRef;
						}
					}
				}
				else if (EntityInfoProvider.IsEntityType(propertyType))
				{
					string reciprocalPropertyName = EntityInfoProvider.ReciprocalPropertyName(property);
					if (!string.IsNullOrEmpty(reciprocalPropertyName))
					{
						// For a single entity property the related type is the property's own
						// type.
						Type reciprocalType = propertyType.GetProperty(reciprocalPropertyName).PropertyType;
						if (EntityInfoProvider.IsVectorType(reciprocalType))
						{
							if (EntityInfoProvider.IsEntityType(EntityInfoProvider.VectorPropertyType(reciprocalType)))
							{
								TypeDef thisTypeRef = GetType(type);
								EntityPropDef thisPropRef = GetEntityProperty(thisTypeRef, property.Name);

								TypeDef otherTypeRef = GetType(propertyType);
								EntityVectorPropDef otherPropRef = GetEntityVectorProperty(otherTypeRef, reciprocalPropertyName);

								thisPropRef.Reciprocal = otherPropRef;
							}
							else throw new Exception(type.Name + "." + property.Name + " is marked with a reciprocal of " + reciprocalPropertyName + " but the reciprocal property is not a vector of entities");
						}
						else if (EntityInfoProvider.IsIndexType(reciprocalType))
						{
							TypeDef thisTypeRef = GetType(type);
							EntityPropDef thisPropRef = GetEntityProperty(thisTypeRef, property.Name);

							TypeDef otherTypeRef = GetType(propertyType);
							EntityIndexPropDef otherPropRef = GetEntityIndexProperty(otherTypeRef, reciprocalPropertyName);

							thisPropRef.Reciprocal = otherPropRef;
						}
						else if (EntityInfoProvider.IsEntityType(reciprocalType))
						{
							TypeDef thisTypeRef = GetType(type);
							EntityPropDef thisPropRef = GetEntityProperty(thisTypeRef, property.Name);

							TypeDef otherTypeRef = GetType(propertyType);
							EntityPropDef otherPropRef = GetEntityProperty(otherTypeRef, reciprocalPropertyName);

							thisPropRef.Reciprocal = otherPropRef;
						}
					}
				}
			}
		}
	}
}
