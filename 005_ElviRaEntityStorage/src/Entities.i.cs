/*
 * Declares the contracts of the entity storage: entities with a type name and ID, spaces that hold
 * and create them with a revision and a change event, writers and parse processors for
 * serialization, keyed indexes and ordered vectors, and string converters.
 */
using ElviRa.EntityStorage;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage {

	public enum ChangePhase { Validate, Remove, Commit }

	public interface IEntity {
		/// <summary>
		/// Type is the entity's type name as a string; EntityType carries the System.Type, which
		/// must be fully qualified here because the property Type hides it.
		/// </summary>
		string Type { get; }
		string ID { get; }
		System.Type EntityType { get; }
	}

	public interface IEntityRepository {
		T Create<T>() where T : IEntity;
		void Commit(IEntity value);
		void Rollback(IEntity value);
		void EntityChanged();
	}

	public interface IEntitySerializer {
		void Serialize(IEntitySpace entitySpace, IEntityWriter entityWriter);
		void Serialize(IEntity entity, IEntityWriter entityWriter);
	}

	public interface IEntitySpace {
		T Get<T>(string id) where T : IEntity;
		System.Collections.Generic.IEnumerable<T> Get<T>() where T : IEntity;
		IEntity New(string entityType, string entityId);
		T New<T>(string entityId) where T : IEntity;

		bool Exists(string id);
		bool Exists<T>(string id);
		bool Exists<T>();

		void Delete(string id);
		void Clear();

		System.Collections.Generic.IEnumerable<IEntity> Entities { get; }

		int Revision { get; }
		event System.EventHandler HasChanged;
	}

	public interface IEntitySpaceStore {
		IEntitySpace this[int id] { get; }
	}

	public interface IEntityWriter {
		void StartEntity(string entityType, string entityId);
		void WriteProperty(string propertyName, string propertyValue);
		void WritePropertyReference(string propertyName, string entityId);
		void StartList(string propertyName);
		void WriteReference(string entityId);
		void WriteValue(string value);
		void EndList();
		void EndEntity();
	}

	public interface IImplementationMap {
		System.Type GetImplementation(string interfaceName);
	}

	public interface IParseProcessor {
		object NewEntity(string entityType, string entityID);
		object NewEntity(object entityRef, string propertyName, string entityID);
		string GetPropertyName(object entityRef, int index);
		void SetProperty(object entityRef, string propertyName, object propertyValue);
		void AddValue(object entityRef, string propertyName, object listValue);
		void Close();
	}

	/// <summary>
	/// Inherits T Transform(S) and adds S Transform(T), giving both directions; for example, with
	/// &lt;int,string&gt; the base maps string to int and this method maps int to string.
	/// </summary>
	public interface IReversibleVectorTransformer<T,S> : IVectorTransformer<S,T> {
		S Transform(T t);
	}

	public interface IVectorTransformer<S,T> {
		T Transform(S s);
	}

	/// <summary>
	/// These non-generic bases let callers count or clear an index or vector without knowing its
	/// type arguments.
	/// </summary>
	public interface Index {
		int Count { get; }
		void Clear();
	}

	public interface Index<T,K> : Index, System.Collections.Generic.IEnumerable<T> {
		T this[K key] { get; }
		void Add(T value);
		/// <summary>
		/// Remove works by key and returns the element, while RemoveRaw takes the element itself
		/// and returns a bool.
		/// </summary>
		T Remove(K key);
		bool RemoveRaw(T value);
	}

	/// <summary>
	/// Carries both the old and the new key together with the phase of the change.
	/// </summary>
	public delegate void KeyChange<KeyType>(object sender, KeyType oldKey, KeyType newKey, ChangePhase phase);

	public interface Vector {
		int Count { get; }
		void Clear();
	}

	public interface Vector<T> : Vector, System.Collections.Generic.IEnumerable<T> {
		T this[int index] { get; set; }
		void Insert(int index, T value);
		void Add(T value);
		T Remove(int index);
		bool Contains(T value);
		int IndexOf(T value);
		bool Remove(T value);
		System.Collections.Generic.IEnumerable<T> Remove(System.Predicate<T> predicate);
	}
}

namespace ElviRa.EntityStorage.Conversion {
	public interface IConverter {
		/// <summary>
		/// The argument order is the reverse of ITypeConverter.FromString: type first, then string.
		/// </summary>
		object FromString(System.Type type, string input);
		string ToString(object input);
	}

	public interface ITypeConverter {
		object FromString(string input, System.Type toType);
		string ToString(object input);
	}
}
