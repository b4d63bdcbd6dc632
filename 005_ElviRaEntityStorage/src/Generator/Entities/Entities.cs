/*
 * Declares the entities that model a schema: type definitions that own named property definitions
 * of several kinds. Each Reciprocal string names the property on the other side that points back,
 * such as Owner paired with TypeDef.Properties and Key paired with SimplePropDef.Indexes.
 */
namespace ElviRa.EntityStorage.Generator.Entities {
	[Entity]
	public interface PropDef : IEntity {
		[Indexable] string Name { get; set; }
		string Description { get; set; }
		string Category { get; set; }

		[Reciprocal("Properties")]
		TypeDef Owner { get; set; }
	}

	[Entity]
	public interface ReciprocatingPropDef : PropDef {
		/// <summary>
		/// The attribute names this same property, so both ends of a reciprocating pair use it.
		/// </summary>
		[Reciprocal("Reciprocal")]
		ReciprocatingPropDef Reciprocal { get; set; }
	}

	[Entity]
	public interface SimplePropDef : PropDef {
		[Reciprocal("Key")]
		Vector<EntityIndexPropDef> Indexes { get; }
		System.Type ValueType { get; set; }
	}

	[Entity]
	public interface EntityIndexPropDef : ReciprocatingPropDef {
		[Reciprocal("Indexes")]
		SimplePropDef Key { get; set; }
		TypeDef IndexedEntityType { get; set; }
	}

	[Entity]
	public interface EntityVectorPropDef : ReciprocatingPropDef {
		TypeDef ContainedEntityType { get; set; }
	}

	[Entity]
	public interface EntityPropDef : ReciprocatingPropDef {
		TypeDef RelatedType { get; set; }
	}

	[Entity]
	public interface ValueVectorPropDef : PropDef {
		System.Type ContainedType { get; set; }
	}

	[Entity]
	public interface TypeDef : IEntity {
		string Name { get; set; }
		string Description { get; set; }
		string Category { get; set; }

		Vector<TypeDef> Bases { get; }
		/// <summary>
		/// Keyed by the Name property that is marked Indexable on PropDef.
		/// </summary>
		[Reciprocal("Owner"), IndexBy("Name")] Index<PropDef, string> Properties { get; }
		Vector<PropDef> ShortHand { get; }
	}
}
