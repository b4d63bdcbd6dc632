/*
 * Emits C# interface source from type definitions. Each TypeDef becomes an interface tagged with
 * entity attributes, and each property becomes a get/set property or a Vector or Index getter,
 * according to its kind. Types are grouped by the namespace part of their ID, which serves as
 * their full name, and are written inside namespace blocks. Description and category text are
 * escaped, while shorthand, reciprocal and key names are inserted as they stand.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator {
	public class WriterToReflection : BaseCSWriter, IImplementationWriter {
		private readonly TextWriter _writer;

		public WriterToReflection(TextWriter writer) {
			_writer = writer;
		}

		private static string GetFullName(TypeDef type) {
			return type.ID;
		}

		public void Write(IEntitySpace space) {
			Write(space.Get<TypeDef>());
		}

		/// <summary>
		/// Types whose ID has no dot are written in the global namespace whenever any other type
		/// has one, so the IDs that refer to them resolve from every namespace; only when none do
		/// are all types written into one generated namespace, e.g. "n" plus 32 hex digits.
		/// </summary>
		private void Write(IEnumerable<TypeDef> types) {
			var nsBuckets = new Dictionary<string, ICollection<TypeDef>>();
			var undotted = new List<TypeDef>();
			foreach(var t in types) {
				string name = GetFullName(t);
				// The ID is split at its last dot, so A.B.C gives namespace A.B.
				int last = name.LastIndexOf('.');
				if(last != -1) {
					var ns = name.Substring(0, last);
					ICollection<TypeDef> bucket;
					if(!nsBuckets.TryGetValue(ns, out bucket))
						bucket = nsBuckets[ns] = new List<TypeDef>();
					bucket.Add(t);
				}
				else
					undotted.Add(t);
			}

			// Example: IDs Shop.Order, Shop.Item and Tag give one bucket Shop holding two types,
			// and Tag is written first, outside any block.
			if(nsBuckets.Keys.Count > 0) {
				undotted.ForEach(t => Write(t, _writer));
				foreach(var ns in nsBuckets.Keys)
					WriteNamespace(ns, nsBuckets[ns], _writer);
			}
			else
				WriteNamespace("n" + Guid.NewGuid().ToString("N"), types, _writer);
		}

		private static void WriteNamespace(string ns, IEnumerable<TypeDef> nsTypes, TextWriter writer) {
			writer.WriteLine("namespace {0}", ns);
			writer.WriteLine("{");
			foreach(TypeDef t in nsTypes)
				Write(t, writer);
			writer.WriteLine("}");
		}

		private static void Write(TypeDef type, TextWriter writer) {
			var bases = new List<string>();
			foreach(TypeDef baz in type.Bases)
				bases.Add(GetFullName(baz));
			// Without listed bases, the interface extends IEntity; when bases are listed, it
			// extends only those.
			if(bases.Count == 0)
				bases.Add("ElviRa.EntityStorage.IEntity");

			writer.WriteLine("[ElviRa.EntityStorage.Entity]");
			// Description and category are escaped before they are inserted between quotes; names
			// are inserted as they stand.
			if(!string.IsNullOrEmpty(type.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(type.Description));
			if(!string.IsNullOrEmpty(type.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(type.Category));
			if(type.ShortHand.Count > 0) {
				var shortNames = new List<string>();
				// Each name is wrapped in quotes, e.g. Name and Code give
				// ShortHandAttribute("Name","Code").
				new List<PropDef>(type.ShortHand).ForEach(obj => {
									shortNames.Add(string.Format("\"{0}\"",obj.Name));
								});
				writer.WriteLine("[ElviRa.EntityStorage.ShortHandAttribute({0})]", string.Join(",", shortNames.ToArray()));
			}
			// The declaration uses Name, whereas bases and property types refer to other types by
			// ID as a full name.
			writer.WriteLine("public interface {0} : {1}", type.Name, string.Join(",", bases.ToArray()));
			writer.WriteLine("{");
			foreach(PropDef prop in type.Properties)
				Write(prop, writer);
			writer.WriteLine("}");
		}

		private static void Write(PropDef prop, TextWriter writer) {
			// A property of none of the five kinds is skipped without any output.
			if(prop is SimplePropDef)
				Write((SimplePropDef)prop, writer);
			else if(prop is ValueVectorPropDef)
				Write((ValueVectorPropDef)prop, writer);
			else if(prop is EntityPropDef)
				Write((EntityPropDef)prop, writer);
			else if(prop is EntityVectorPropDef)
				Write((EntityVectorPropDef)prop, writer);
			else if(prop is EntityIndexPropDef)
				Write((EntityIndexPropDef)prop, writer);
		}

		private static void Write(SimplePropDef prop, TextWriter writer) {
			// The Indexable marker appears once the property has any entry in Indexes.
			if(prop.Indexes.Count > 0)
				writer.WriteLine("[ElviRa.EntityStorage.Indexable]");
			if(!string.IsNullOrEmpty(prop.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
			if(!string.IsNullOrEmpty(prop.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
			// Simple properties get both a getter and a setter, while vector and index properties
			// get only a getter.
			writer.WriteLine("{0} {1} {{ get; set; }}", ResolveTypeName(prop.ValueType), prop.Name);
		}

		private static void Write(ValueVectorPropDef prop, TextWriter writer) {
			if (!string.IsNullOrEmpty(prop.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
			if (!string.IsNullOrEmpty(prop.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
			writer.WriteLine("ElviRa.EntityStorage.Vector<{0}> {1} {{ get; }}", ResolveTypeName(prop.ContainedType), prop.Name);
		}

		private static void Write(EntityPropDef prop, TextWriter writer) {
			// The attribute carries only the other property's name, not its declaring type.
			if(prop.Reciprocal != null)
				writer.WriteLine("[ElviRa.EntityStorage.Reciprocal(\"{0}\")]", prop.Reciprocal.Name);
			if (!string.IsNullOrEmpty(prop.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
			if (!string.IsNullOrEmpty(prop.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
			writer.WriteLine("{0} {1} {{ get; set; }}", GetFullName(prop.RelatedType), prop.Name);
		}

		private static void Write(EntityVectorPropDef prop, TextWriter writer) {
			if(prop.Reciprocal != null)
				writer.WriteLine("[ElviRa.EntityStorage.Reciprocal(\"{0}\")]", prop.Reciprocal.Name);
			if (!string.IsNullOrEmpty(prop.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
			if (!string.IsNullOrEmpty(prop.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
			writer.WriteLine("ElviRa.EntityStorage.Vector<{0}> {1} {{ get; }}", GetFullName(prop.ContainedEntityType), prop.Name);
		}

		private static void Write(EntityIndexPropDef prop, TextWriter writer) {
			if(prop.Reciprocal != null)
				writer.WriteLine("[ElviRa.EntityStorage.Reciprocal(\"{0}\")]", prop.Reciprocal.Name);
			if (!string.IsNullOrEmpty(prop.Description))
				writer.WriteLine("[System.ComponentModel.Description(\"{0}\")]", EscapeLiteral(prop.Description));
			if (!string.IsNullOrEmpty(prop.Category))
				writer.WriteLine("[System.ComponentModel.Category(\"{0}\")]", EscapeLiteral(prop.Category));
			// The key's name goes into IndexBy, and its value type becomes the key type argument.
			// For example, key Code of type string on Shop.Item gives Index<Shop.Item,
			// System.String>.
			writer.WriteLine("[ElviRa.EntityStorage.IndexBy(\"{0}\")]", prop.Key.Name);
			writer.WriteLine("ElviRa.EntityStorage.Index<{0}, {1}> {2} {{ get; }}", GetFullName(prop.IndexedEntityType), ResolveTypeName(prop.Key.ValueType), prop.Name);
		}
	}
}
