/*
 * Builds type definitions from a meta XML document, read either from a file path or from an XML
 * string. Each pass over the meta/type elements looks definitions up again by name through the
 * inherited lookup methods. The passes run in a fixed order: type attributes, base types,
 * properties, shorthand lists, then reciprocal links. Later passes rely on finding, by name, the
 * types and properties that earlier passes added.
 */
using System;
using System.Xml;
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator {
	public class BuilderFromMetaXml : TypeDefBuilder {
		public BuilderFromMetaXml(string file) : this(file, true) {}

		public BuilderFromMetaXml(string content, bool isFile) {
			var doc = new XmlDocument();
			// With no resolver set, external entities and DTDs referenced by the document are not
			// fetched while loading.
			doc.XmlResolver = null;
			if(isFile)
				doc.Load(content);
			else
				doc.LoadXml(content);

			LoadDocument(doc);
		}

		/// <summary>
		/// A type element names itself with the name and fullname attributes, while references to
		/// other types use typeref and fulltyperef (see GetTypeRef).
		/// </summary>
		private TypeDef GetType(XmlElement node) {
			return GetType(node.GetAttribute("name"), node.GetAttribute("fullname"));
		}

		private TypeDef GetTypeRef(XmlElement node) {
			return GetType(node.GetAttribute("typeref"), node.GetAttribute("fulltyperef"));
		}

		/// <summary>
		/// The lookup ignores case and returns null instead of throwing on an unknown name. Any
		/// name that cannot be resolved, for example one in an assembly that is not loaded, falls
		/// back to string.
		/// </summary>
		private static Type ResolveType(string fullname) {
			var type = Type.GetType(fullname, false, true);
		    if (type == null)
		    {
		        type = typeof (string);
		    }
		    return type;
		}

		private void LoadDocument(XmlNode doc) {
			// Only type elements directly under a root element named meta are read.
			var types = doc.SelectNodes("meta/type");

			foreach(XmlElement t in types)
				LoadType(t);

			// Bases are linked in their own pass, after every type element has been visited once,
			// so a base may appear later in the document than the type that names it.
			foreach(XmlElement t in types)
				LoadBases(t);

			foreach(XmlElement t in types)
				LoadProperties(t);

			// Shorthand entries name properties, so they are resolved only after every type's
			// properties are loaded. Entries without a value attribute are skipped by the XPath.
			foreach(XmlElement t in types) {
				var type = GetType(t);
				foreach(XmlElement shrt in t.SelectNodes("short/short[@value]"))
				    type.ShortHand.Add(ResolveProperty(type, shrt.GetAttribute("value")));
			}

			// Reciprocals run last because they look up properties on both the owning type and the
			// other type, which must already exist.
			foreach(XmlElement t in types)
				LoadReciprocals(t);
		}

		private void LoadType(XmlElement node) {
			var type = GetType(node);
			type.Description = node.GetAttribute("description");
			type.Category = node.GetAttribute("category");
		}

		private void LoadBases(XmlElement node) {
			var type = GetType(node);
			foreach(XmlElement b in node.SelectNodes("base"))
				type.Bases.Add(GetTypeRef(b));
		}

		private void LoadProperties(XmlElement node) {
			var type = GetType(node);

			foreach(XmlElement simple in node.SelectNodes("simple"))
				LoadSimpleProperty(simple, type);

			foreach(XmlElement index in node.SelectNodes("index"))
				LoadIndexProperty(index, type);

			foreach(XmlElement relation in node.SelectNodes("relation"))
				LoadRelationProperty(relation, type);

			foreach(XmlElement multirelation in node.SelectNodes("multirelation"))
				LoadMultiRelationProperty(multirelation, type);

			foreach(XmlElement multivalue in node.SelectNodes("multivalue"))
				LoadMultiValueProperty(multivalue, type);
		}

		private void LoadSimpleProperty(XmlElement simple, TypeDef type) {
			var prop = GetSimpleProperty(type, simple.GetAttribute("name"));
			var fulltype = simple.GetAttribute("fulltype");
			prop.ValueType = ResolveType(fulltype);
			prop.Description = simple.GetAttribute("description");
			prop.Category = simple.GetAttribute("category");
		}

		private void LoadIndexProperty(XmlElement index, TypeDef type) {
			var name = index.GetAttribute("name");
			var keyname = index.GetAttribute("key");
			// The indexed type comes from a child typeref element. The key is then looked up as a
			// simple property on that indexed type, not on the owning type.
			var indexedtype = GetTypeRef((XmlElement)index.SelectSingleNode("typeref"));

			var prop = GetEntityIndexProperty(type, name);
			prop.IndexedEntityType = indexedtype;
			prop.Key = GetSimpleProperty(indexedtype, keyname);
			prop.Description = index.GetAttribute("description");
			prop.Category = index.GetAttribute("category");
		}

		private void LoadRelationProperty(XmlElement relation, TypeDef type) {
			var name = relation.GetAttribute("name");
			var related = GetTypeRef((XmlElement)relation.SelectSingleNode("typeref"));

			var prop = GetEntityProperty(type, name);
			prop.RelatedType = related;
			prop.Description = relation.GetAttribute("description");
			prop.Category = relation.GetAttribute("category");
		}

		private void LoadMultiRelationProperty(XmlElement multirelation, TypeDef type) {
			var name = multirelation.GetAttribute("name");
			var contained = GetTypeRef((XmlElement)multirelation.SelectSingleNode("typeref"));

			var prop = GetEntityVectorProperty(type, name);
			prop.ContainedEntityType = contained;
			prop.Description = multirelation.GetAttribute("description");
			prop.Category = multirelation.GetAttribute("category");
		}

		private void LoadMultiValueProperty(XmlElement multivalue, TypeDef type) {
			var name = multivalue.GetAttribute("name");
			var contained = ResolveType(multivalue.GetAttribute("fulltype"));

			var prop = GetValueVectorProperty(type, name);
			prop.ContainedType = contained;
			prop.Description = multivalue.GetAttribute("description");
			prop.Category = multivalue.GetAttribute("category");
		}

		private void LoadReciprocals(XmlElement node) {
			var type = GetType(node);

			foreach(XmlElement r in node.SelectNodes("reciprocal")) {
				// Both properties are cast to ReciprocatingPropDef, so a reciprocal that names a
				// property of another kind throws InvalidCastException.
				var a = (ReciprocatingPropDef)type.Properties[r.GetAttribute("property")];
				var b = (ReciprocatingPropDef)GetTypeRef((XmlElement)r.SelectSingleNode("othertyperef")).Properties[r.GetAttribute("otherproperty")];

				a.Reciprocal = b;
			}
		}
	}
}
