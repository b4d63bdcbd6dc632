/*
 * Generates C# source for the implementation classes of the entity types held in an entity space.
 * Write pulls every TypeDef from the space and wraps them all in one namespace block. For each
 * type, WriteType first emits an internal backdoor interface and then a sealed implementation
 * class. The backdoor interfaces carry AddTo/RemoveFrom methods and key-change events that
 * generated classes call on one another, so one side of a reciprocal relation can update the other
 * without going through its public setter. Both the constructor writer and the member writer walk
 * the type's own and inherited properties, so each class holds storage for everything its bases
 * declare.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElviRa.EntityStorage.Generator.Entities;
using ElviRa.EntityStorage.Impl;

namespace ElviRa.EntityStorage.Generator
{
    public class WriterToCSImplementation : BaseCSWriter, IImplementationWriter
    {
        /// <summary>
        /// Target namespace of the generated code. When the constructor receives null, it becomes
        /// "n" followed by the 32 hex digits of a new Guid, so each such writer produces a distinct
        /// namespace name.
        /// </summary>
        public readonly string Namespace;
        /// <summary>
        /// Output sink used by Write(IEntitySpace). This class neither flushes nor closes it.
        /// </summary>
        private readonly TextWriter Writer;

        public WriterToCSImplementation(string ns, TextWriter writer)
        {
            Namespace = ns ?? ("n" + Guid.NewGuid().ToString("N"));
            Writer = writer;
        }

        /// <summary>
        /// Emits every TypeDef of the space, in the order Get returns them, into a single namespace
        /// block on the stored writer. Each call writes a complete namespace, so two calls on one
        /// writer produce two separate namespace blocks.
        /// </summary>
        public void Write(IEntitySpace space)
        {
            Write(Writer, Namespace, space.Get<TypeDef>());
        }

        private static void Write(TextWriter writer, string ns, IEnumerable<TypeDef> values)
        {
            writer.WriteLine("namespace {0}", ns);
            writer.WriteLine("{");

            foreach (var def in values)
            {
                WriteType(def, writer);
            }

            writer.WriteLine("}");
        }

        /// <summary>
        /// The backdoor interface and the implementation class are emitted as two sibling top-level
        /// types inside the namespace.
        /// </summary>
        private static void WriteType(TypeDef type, TextWriter writer)
        {
            WriteTypeBackdoor(type, writer);
            WriteTypeClass(type, writer);
        }

        /// <summary>
        /// Naming scheme shared by every generated reference. A type named Person gets the backdoor
        /// IPerson and the class PersonImpl, while its public entity interface is referred to by
        /// its ID.
        /// </summary>
        private static string GetBackdoorName(TypeDef type)
        {
            return "I" + type.Name;
        }

        private static string GetImplementationName(TypeDef type)
        {
            return type.Name + "Impl";
        }

        /// <summary>
        /// The type's ID is used verbatim as the qualified name of its public interface, so it has
        /// to be a valid C# type name.
        /// </summary>
        private static string GetFullName(TypeDef type)
        {
            return type.ID;
        }

        /// <summary>
        /// Collects all direct and indirect bases depth-first, without duplicates. For C : B and B
        /// : A the result is [B, A]. For D : B, C where both derive from A, it is [B, A, C],
        /// because A is kept only at its first position. Duplicates are detected with
        /// List.Contains, so TypeDef equality decides.
        /// </summary>
        private static IEnumerable<TypeDef> GetAllBases(TypeDef type)
        {
            var bases = new List<TypeDef>();
            foreach (var baseType in type.Bases)
            {
                if (!bases.Contains(baseType))
                    bases.Add(baseType);
                foreach (var ancestor in GetAllBases(baseType))
                {
                    if (!bases.Contains(ancestor))
                        bases.Add(ancestor);
                }
            }
            return bases;
        }

        /// <summary>
        /// Returns the type's own properties first, then those reached recursively through each
        /// base in turn, skipping any already in the list. A property declared on a shared ancestor
        /// therefore appears once. Because the constructor and the member writer both use this
        /// list, every derived class gets its own fields and members for inherited properties.
        /// </summary>
        private static IEnumerable<PropDef> GetAllProperties(TypeDef type)
        {
            var propDefs = new List<PropDef>(type.Properties);
            foreach (var baseType in type.Bases)
            {
                foreach(var baseProp in GetAllProperties(baseType))
                {
                    if (!propDefs.Contains(baseProp))
                        propDefs.Add(baseProp);
                }
            }

            return propDefs;
        }


        /// <summary>
        /// Declares the internal interface for the type's own properties only; inherited members
        /// are covered because the class also implements each base's backdoor. A reciprocating
        /// property with a partner gets AddTo/RemoveFrom methods typed by the partner's owner: a
        /// property Members whose reciprocal lives on Person yields AddToMembers(Person) and
        /// RemoveFromMembers(Person). A simple property gets a Change event only when it has at
        /// least one index.
        /// </summary>
        private static void WriteTypeBackdoor(TypeDef type, TextWriter writer)
        {
            writer.WriteLine("internal interface {0}", GetBackdoorName(type));
            writer.WriteLine("{");

            foreach (var prop in type.Properties)
            {
                // Reciprocating properties are tested first. One whose Reciprocal is null
                // contributes nothing to the interface.
                var @reciprocal = prop as ReciprocatingPropDef;
                if (@reciprocal != null)
                {
                    if (@reciprocal.Reciprocal != null)
                    {
                        writer.WriteLine("void AddTo{0}({1} value);", @reciprocal.Name, GetFullName(@reciprocal.Reciprocal.Owner));
                        writer.WriteLine("void RemoveFrom{0}({1} value);", @reciprocal.Name, GetFullName(@reciprocal.Reciprocal.Owner));
                    }
                }
                else
                {
                    var value = prop as SimplePropDef;
                    if (value != null)
                    {
                        if (value.Indexes.Count > 0)
                        {
                            writer.WriteLine("\t\tevent ElviRa.EntityStorage.KeyChange<{0}> {1}Change;", ResolveTypeName(value.ValueType), value.Name);
                        }
                    }
                }
            }
            writer.WriteLine("}");
        }

        /// <summary>
        /// Builds the class declaration. EntityImpl&lt;T&gt; heads the list because C# requires the
        /// base class before interfaces. It is followed by the type's public interface, its
        /// backdoor, and then those of every base.
        /// </summary>
        private static void WriteTypeClass(TypeDef type, TextWriter writer)
        {
            var interfaces = new List<string>();
            interfaces.Add(string.Format("ElviRa.EntityStorage.Impl.EntityImpl<{0}>", GetFullName(type)));
            interfaces.Add(GetFullName(type));
            interfaces.Add(GetBackdoorName(type));

            // Each base type, direct or inherited, adds both its public interface and its backdoor
            // interface, so casts to a base's backdoor in other generated code succeed on this class.
            foreach (var baseType in GetAllBases(type))
            {
                interfaces.Add(GetFullName(baseType));
                interfaces.Add(GetBackdoorName(baseType));
            }
            // ImplementsEntity ties the class to its public interface. Description and Category
            // attributes appear only for non-empty text, and that text passes through
            // EscapeLiteral because it is placed inside a string literal.
            writer.WriteLine("[ElviRa.EntityStorage.ImplementsEntity(typeof({0}))]", GetFullName(type));
            if (!string.IsNullOrEmpty(type.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(type.Description));
            if (!string.IsNullOrEmpty(type.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(type.Category));

            // The generated class is internal and sealed, and the Impl suffix keeps its name apart
            // from the public interface named by the ID.
            writer.WriteLine("internal sealed class {0} : {1}", GetImplementationName(type), string.Join(",", interfaces.ToArray()));
            writer.WriteLine("{");
            WriteTypeConstructor(type, writer);

            WriteTypeProperties(type, writer);

            writer.WriteLine("}");
        }

        /// <summary>
        /// Each generated class gets a constructor taking an id and a repository, both forwarded to
        /// EntityImpl. The body creates the collection objects for all own and inherited
        /// properties.
        /// </summary>
        private static void WriteTypeConstructor(TypeDef type, TextWriter writer)
        {
            writer.WriteLine("\tpublic {0}(string id, ElviRa.EntityStorage.IEntityRepository repository) : base(id, repository)", GetImplementationName(type));
            writer.WriteLine("\t{");
            foreach (var prop in GetAllProperties(type))
            {
                WritePropertyConstructor(prop, writer);
            }

            writer.WriteLine("\t}");
        }

        private static void WriteTypeProperties(TypeDef type, TextWriter writer)
        {
            foreach (var prop in GetAllProperties(type))
            {
                WriteProperty(prop, writer);
            }
        }

        /// <summary>
        /// Only collection-like properties are constructed here: value vectors, entity vectors and
        /// entity indexes get new objects. Simple and single-entity fields keep their default of
        /// null or zero until they are set. Entity vectors and indexes receive this, so their
        /// nested classes can call back through _thisEntity.
        /// </summary>
        private static void WritePropertyConstructor(PropDef propDef, TextWriter writer)
        {
            var valueVector = propDef as ValueVectorPropDef;
            if (valueVector != null)
            {
                writer.WriteLine("\t\t_{0} = new ElviRa.EntityStorage.Impl.ValueVector<{1}>(repository);",
                                 valueVector.Name, ResolveTypeName(valueVector.ContainedType));
                return;
            }

            var entityVector = propDef as EntityVectorPropDef;
            if (entityVector != null)
            {
                writer.WriteLine("\t\t_{0} = new {0}Vector(this, repository);", entityVector.Name);
                return;
            }

            var entityIndex = propDef as EntityIndexPropDef;
            if (entityIndex != null)
            {
                writer.WriteLine("\t\t_{0} = new {0}Index(this, repository);", entityIndex.Name);
            }
        }

        /// <summary>
        /// Dispatches on the runtime kind of the property, taking the first cast that succeeds. A
        /// property of no listed kind emits nothing.
        /// </summary>
        private static void WriteProperty(PropDef prop, TextWriter writer)
        {
            var value = prop as SimplePropDef;
            if (value != null)
            {
                WriteProperty(value, writer);
                return;
            }

            var valueVector = prop as ValueVectorPropDef;
            if (valueVector != null)
            {
                WriteProperty(valueVector, writer);
                return;
            }

            var entity = prop as EntityPropDef;
            if (entity != null)
            {
                WriteProperty(entity, writer);
                return;
            }

            var entityVector = prop as EntityVectorPropDef;
            if (entityVector != null)
            {
                WriteProperty(entityVector, writer);
                return;
            }

            var entityIndex = prop as EntityIndexPropDef;
            if (entityIndex != null)
            {
                WriteProperty(entityIndex, writer);
            }
        }

        /// <summary>
        /// Emits a backing field and a public property. The setter returns early when the value is
        /// unchanged, so a no-op assignment neither raises Change events nor calls AnnounceChanged.
        /// </summary>
        private static void WriteProperty(SimplePropDef prop, TextWriter writer)
        {
            var typeName = ResolveTypeName(prop.ValueType);

            writer.WriteLine("private {0} _{1};", typeName, prop.Name);
            if (!string.IsNullOrEmpty(prop.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
            if (!string.IsNullOrEmpty(prop.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));

            writer.WriteLine("public {0} {1}", typeName, prop.Name);
            writer.WriteLine("{");
            writer.WriteLine("get {{ return _{0}; }}", prop.Name);
            writer.WriteLine("set");
            writer.WriteLine("{");
            writer.WriteLine("if (value == _{0}) return;", prop.Name);

            // For indexed properties, the setter raises the Change event twice around the
            // assignment. The first call uses ChangePhase.Validate, before the field changes; the
            // second uses Commit, after it. Both carry the old and the new value.
            if (prop.Indexes.Count > 0)
            {
                // oldValue is declared only in this branch and is reused by the Commit call below,
                // so both blocks must keep the same condition.
                writer.WriteLine("{0} oldValue = _{1};", typeName, prop.Name);
                writer.WriteLine("if ({0}Change != null)", prop.Name);
                writer.WriteLine("{0}Change(this, oldValue, value, ElviRa.EntityStorage.ChangePhase.Validate);", prop.Name);
            }

            writer.WriteLine("_{0} = value;", prop.Name);

            if (prop.Indexes.Count > 0)
            {
                writer.WriteLine("if ({0}Change != null)", prop.Name);
                writer.WriteLine("{0}Change(this, oldValue, value, ElviRa.EntityStorage.ChangePhase.Commit);", prop.Name);
            }

            writer.WriteLine("AnnounceChanged();");
            writer.WriteLine("}");       // Set
            writer.WriteLine("}");       // Property

            // This public event also implements the event that WriteTypeBackdoor declared on the
            // backdoor interface under the same name and type.
            if (prop.Indexes.Count > 0)
            {
                writer.WriteLine("public event ElviRa.EntityStorage.KeyChange<{0}> {1}Change;", typeName, prop.Name);
            }
        }

        /// <summary>
        /// A value vector is read-only from outside. The field holds the ValueVector created in the
        /// constructor, and the property exposes it as Vector&lt;T&gt; with no setter.
        /// </summary>
        private static void WriteProperty(ValueVectorPropDef prop, TextWriter writer)
        {
            var typeName = ResolveTypeName(prop.ContainedType);

            writer.WriteLine("private ElviRa.EntityStorage.Impl.ValueVector<{0}> _{1};", typeName, prop.Name);
            if (!string.IsNullOrEmpty(prop.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
            if (!string.IsNullOrEmpty(prop.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));

            writer.WriteLine("public ElviRa.EntityStorage.Vector<{0}> {1}", typeName, prop.Name);
            writer.WriteLine("{");
            writer.WriteLine("get {{ return _{0}; }}", prop.Name);
            writer.WriteLine("}");       // Property
        }


        /// <summary>
        /// Single-entity reference. With a reciprocal, the setter keeps both sides consistent: it
        /// detaches this entity from the old target, assigns the field, then attaches to the new
        /// target, each step going through the target's backdoor interface.
        /// </summary>
        private static void WriteProperty(EntityPropDef prop, TextWriter writer)
        {
            var reciprocal = prop.Reciprocal;

            writer.WriteLine("private {0} _{1};", GetFullName(prop.RelatedType), prop.Name);
            if (!string.IsNullOrEmpty(prop.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
            if (!string.IsNullOrEmpty(prop.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));

            writer.WriteLine("public {0} {1}", GetFullName(prop.RelatedType), prop.Name);
            writer.WriteLine("{");
            writer.WriteLine("get {{ return _{0}; }}", prop.Name);
            writer.WriteLine("set");
            writer.WriteLine("{");
            writer.WriteLine("if (value == _{0}) return;", prop.Name);

            if (reciprocal != null)
            {
                writer.WriteLine("if (_{0} != null)", prop.Name);
                writer.WriteLine("(({0})_{1}).RemoveFrom{2}(this);", GetBackdoorName(prop.RelatedType), prop.Name, reciprocal.Name);
            }

            writer.WriteLine("_{0} = value;", prop.Name);

            if (reciprocal != null)
            {
                writer.WriteLine("if (_{0} != null)", prop.Name);
                writer.WriteLine("(({0})_{1}).AddTo{2}(this);", GetBackdoorName(prop.RelatedType), prop.Name, reciprocal.Name);
            }

            writer.WriteLine("AnnounceChanged();");
            writer.WriteLine("}");       // Set
            writer.WriteLine("}");       // Property

            // These explicit implementations run when the other side starts the change. They only
            // adjust this field and do not call AddTo back on the new value, which the initiator
            // has already updated. AddTo still tells any previous target to drop this entity.
            // RemoveFrom clears the field only if it still points at the given value, so a stale
            // removal after reassignment is ignored.
            if (reciprocal != null)
            {
                writer.WriteLine("void {0}.AddTo{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(prop.RelatedType));
                writer.WriteLine("{");
                writer.WriteLine("if (_{0} != value)", prop.Name);
                writer.WriteLine("{");
                writer.WriteLine("if (_{0} != null)", prop.Name);
                writer.WriteLine("(({0})_{1}).RemoveFrom{2}(this);", GetBackdoorName(prop.RelatedType), prop.Name, reciprocal.Name);
                writer.WriteLine("_{0} = value;", prop.Name);
                writer.WriteLine("}");   // if (_prop != value)
                writer.WriteLine("}");   // AddTo

                writer.WriteLine("void {0}.RemoveFrom{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(prop.RelatedType));
                writer.WriteLine("{");
                writer.WriteLine("if (_{0} == value)", prop.Name);
                writer.WriteLine("_{0} = null;", prop.Name);
                writer.WriteLine("}");   // RemoveFrom
            }
        }

        /// <summary>
        /// Entity collection backed by a nested {Name}Vector class derived from
        /// EntityVector&lt;Owner, Contained&gt;. The generated Connect and Disconnect overrides
        /// forward to the contained entity's AddTo/RemoveFrom for the reciprocal property, passing
        /// the owning entity. Without a reciprocal, their bodies are empty.
        /// </summary>
        private static void WriteProperty(EntityVectorPropDef prop, TextWriter writer)
        {
            var reciprocal = prop.Reciprocal;

            writer.WriteLine("private readonly {0}Vector _{0};", prop.Name);
            if (!string.IsNullOrEmpty(prop.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
            if (!string.IsNullOrEmpty(prop.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
            writer.WriteLine("public ElviRa.EntityStorage.Vector<{0}> {1}", GetFullName(prop.ContainedEntityType), prop.Name);
            writer.WriteLine("{");
            writer.WriteLine("get {{ return _{0}; }}", prop.Name);
            writer.WriteLine("}");     // Property
            writer.WriteLine("private sealed class {0}Vector : ElviRa.EntityStorage.Impl.EntityVector<{1}, {2}>", prop.Name, GetFullName(prop.Owner), GetFullName(prop.ContainedEntityType));
            writer.WriteLine("{");
            writer.WriteLine("\t\t\tpublic {0}Vector({1} thisEntity, ElviRa.EntityStorage.IEntityRepository repository) : base(thisEntity, repository) {{}}", prop.Name, GetFullName(prop.Owner));

            writer.WriteLine("protected override void Connect({0} value)", GetFullName(prop.ContainedEntityType));
            writer.WriteLine("{");
            if (reciprocal != null)
            {
                writer.WriteLine("(({0})value).AddTo{1}(_thisEntity);", GetBackdoorName(reciprocal.Owner), reciprocal.Name);
            }
            writer.WriteLine("}");     // Connect

            writer.WriteLine("protected override void Disconnect({0} value)", GetFullName(prop.ContainedEntityType));
            writer.WriteLine("{");
            if (reciprocal != null)
            {
                writer.WriteLine("(({0})value).RemoveFrom{1}(_thisEntity);", GetBackdoorName(reciprocal.Owner), reciprocal.Name);
            }
            writer.WriteLine("}");     // Disconnect

            writer.WriteLine("}");     // vector
            // When the other side starts the change, the owner's backdoor methods add or remove
            // the entity through the vector's ICollection<T> interface.
            if (reciprocal != null)
            {
                writer.WriteLine("void {0}.AddTo{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(reciprocal.Owner));
                writer.WriteLine("{");
                writer.WriteLine("((System.Collections.Generic.ICollection<{0}>)_{1}).Add(value);", GetFullName(reciprocal.Owner), prop.Name);
                writer.WriteLine("}");  // AddTo

                writer.WriteLine("void {0}.RemoveFrom{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(reciprocal.Owner));
                writer.WriteLine("{");
                writer.WriteLine("((System.Collections.Generic.ICollection<{0}>)_{1}).Remove(value);", GetFullName(reciprocal.Owner), prop.Name);
                writer.WriteLine("}");  // RemoveFrom
            }
        }


        /// <summary>
        /// Entity index keyed by a simple property of the indexed type, backed by a nested
        /// {Name}Index class derived from EntityIndex&lt;Owner, Indexed, Key&gt;. The key's Change
        /// event is reached through the indexed type's own backdoor interface. That interface
        /// declares the event only when the key is a property of that type itself with at least one
        /// index; otherwise the generated subscription does not compile.
        /// </summary>
        private static void WriteProperty(EntityIndexPropDef prop, TextWriter writer)
        {
            var reciprocal = prop.Reciprocal;

            writer.WriteLine("private {0}Index _{0};", prop.Name);
            if (!string.IsNullOrEmpty(prop.Description))
                writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
            if (!string.IsNullOrEmpty(prop.Category))
                writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));

            var keyTypeName = ResolveTypeName(prop.Key.ValueType);

            writer.WriteLine("public ElviRa.EntityStorage.Index<{0}, {1}> {2}", GetFullName(prop.IndexedEntityType), keyTypeName, prop.Name);
            writer.WriteLine("{");
            writer.WriteLine("get {{ return _{0}; }}", prop.Name);
            writer.WriteLine("}");   // Property

            writer.WriteLine("private sealed class {0}Index : ElviRa.EntityStorage.Impl.EntityIndex<{1}, {2}, {3}>", prop.Name, GetFullName(prop.Owner), GetFullName(prop.IndexedEntityType), keyTypeName);
            writer.WriteLine("{");
            writer.WriteLine("\t\t\tpublic {0}Index({1} thisEntity, ElviRa.EntityStorage.IEntityRepository repository) : base(thisEntity, repository) {{}}", prop.Name, GetFullName(prop.Owner));
            writer.WriteLine("protected override void Connect({0} value)", GetFullName(prop.IndexedEntityType));
            writer.WriteLine("{");

            if (reciprocal != null)
            {
                writer.WriteLine("(({0})value).AddTo{1}(_thisEntity);", GetBackdoorName(prop.IndexedEntityType), reciprocal.Name);
            }

            // Connect subscribes OnKeyChange to the member's key event, and Disconnect below
            // unsubscribes it. The index is therefore notified of key changes only while the
            // entity is contained.
            writer.WriteLine("(({0})value).{1}Change += OnKeyChange;", GetBackdoorName(prop.IndexedEntityType), prop.Key.Name);

            writer.WriteLine("}");  // Connect

            writer.WriteLine("protected override void Disconnect({0} value)", GetFullName(prop.IndexedEntityType));
            writer.WriteLine("{");

            if (reciprocal != null)
            {
                writer.WriteLine("(({0})value).RemoveFrom{1}(_thisEntity);", GetBackdoorName(prop.IndexedEntityType), reciprocal.Name);
            }

            writer.WriteLine("(({0})value).{1}Change -= OnKeyChange;", GetBackdoorName(prop.IndexedEntityType), prop.Key.Name);

            writer.WriteLine("}");  // Disconnect

            // GetKey reads the key property directly through the indexed type's public interface.
            writer.WriteLine("protected override {0} GetKey({1} value)", keyTypeName, GetFullName(prop.IndexedEntityType));
            writer.WriteLine("{");

            writer.WriteLine("return value.{0};", prop.Key.Name);

            writer.WriteLine("}"); // GetKey

            writer.WriteLine("}");  // index

            if (reciprocal != null)
            {
                writer.WriteLine("void {0}.AddTo{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(prop.IndexedEntityType));
                writer.WriteLine("{");
                // AddRaw and RemoveRaw are used when the other side starts the change, unlike the
                // ICollection path the vector uses; the key-change subscription that Connect and
                // Disconnect would make is made here.
                writer.WriteLine("_{1}.AddRaw(value);", GetFullName(prop.IndexedEntityType), prop.Name);
                writer.WriteLine("(({0})value).{1}Change += _{2}.OnKeyChange;", GetBackdoorName(prop.IndexedEntityType), prop.Key.Name, prop.Name);
                writer.WriteLine("}");  // AddTo

                writer.WriteLine("void {0}.RemoveFrom{1}({2} value)", GetBackdoorName(prop.Owner), prop.Name, GetFullName(prop.IndexedEntityType));
                writer.WriteLine("{");
                writer.WriteLine("_{1}.RemoveRaw(value);", GetFullName(prop.IndexedEntityType), prop.Name);
                writer.WriteLine("(({0})value).{1}Change -= _{2}.OnKeyChange;", GetBackdoorName(prop.IndexedEntityType), prop.Key.Name, prop.Name);
                writer.WriteLine("}");  // RemoveFrom
            }
        }
    }
}
