/*
 * Declares internal hooks, one Add/Remove pair for each reciprocal property in the entity
 * definitions, such as AddToOwner for PropDef.Owner; PropDef also exposes NameChange for its
 * indexed Name.
 */
namespace ElviRa.EntityStorage.Generator.Entities.Implementation {
	interface IEntityIndexPropDef {
		void AddToKey(SimplePropDef value);
		void RemoveFromKey(SimplePropDef value);
	}

	interface IPropDef {
		/// <summary>
		/// Uses KeyChange with string keys, matching TypeDef.Properties being indexed by Name.
		/// </summary>
		event KeyChange<string> NameChange;
		void AddToOwner(TypeDef value);
		void RemoveFromOwner(TypeDef value);
	}

	interface IReciprocatingPropDef {
		void AddToReciprocal(ReciprocatingPropDef value);
		void RemoveFromReciprocal(ReciprocatingPropDef value);
	}

	interface ISimplePropDef {
		void AddToIndexes(EntityIndexPropDef value);
		void RemoveFromIndexes(EntityIndexPropDef value);
	}

	interface ITypeDef {
		void AddToProperties(PropDef value);
		void RemoveFromProperties(PropDef value);
	}

	interface IEntityPropDef {
	}

	interface IEntityVectorPropDef {
	}

	interface IValueVectorPropDef {
	}
}
