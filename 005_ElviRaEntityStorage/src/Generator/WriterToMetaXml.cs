/*
 * Serializes the type definitions of an entity space into an XML metadata document with a meta
 * root and one type element per TypeDef. Write pulls the TypeDefs from the space and writes them
 * in sequence. A failure on any type is rethrown as an ApplicationException naming that type's ID
 * and Name, with the original as the inner exception. WriteTypeDef writes the type's attributes,
 * then its short-hand list, base references, reciprocal links, and finally one element per own
 * property chosen by the property's kind. Inherited properties are not repeated, so a reader must
 * follow the base elements.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElviRa.EntityStorage.Generator.Entities;
using ElviRa.EntityStorage.Impl;
using System.Xml;

namespace ElviRa.EntityStorage.Generator
{
    public class WriterToMetaXml : IImplementationWriter
    {
        private readonly TextWriter Writer;

        public WriterToMetaXml(TextWriter writer)
        {
            Writer = writer;
        }

        private static string GetFullName(TypeDef type)
        {
            return type.ID;
        }

        public void Write(IEntitySpace space)
        {
            Write(space.Get<TypeDef>());
        }
        private void Write(IEnumerable<TypeDef> types)
        {
            Write(Writer, types);
        }

        private static void Write(TextWriter writer, IEnumerable<TypeDef> values)
        {
            // The whole document is written through one XmlTextWriter wrapping the supplied
            // TextWriter. The root element and the document are closed only after the loop has
            // finished every type.
            using (var xmlWriter = new XmlTextWriter(writer))
            {
                xmlWriter.WriteStartDocument();
                xmlWriter.WriteStartElement("meta");

                foreach (var def in values)
                {
                    try
                    {
                        WriteTypeDef(def, xmlWriter);
                    }
                    catch(Exception ex)
                    {
                        throw new ApplicationException("Failed to write type: " + def.ID + ", " + def.Name, ex);
                    }
                }

                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndDocument();
            }
        }

        /// <summary>
        /// Writes one attribute on the currently open element. Callers must write all attributes
        /// before any child element, because XmlWriter rejects attributes once element content has
        /// started.
        /// </summary>
        private static void Write(string name, string value, XmlWriter writer)
        {
            writer.WriteStartAttribute(name);
            writer.WriteString(value);
            writer.WriteEndAttribute();
        }

        /// <summary>
        /// A type reference element carries the short name as typeref and the ID as fulltyperef.
        /// </summary>
        private static void WriteTypeRef(string name, TypeDef type, XmlWriter writer)
        {
            writer.WriteStartElement(name);
            Write("typeref", type.Name, writer);
            Write("fulltyperef", GetFullName(type), writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Records a link from this property to its partner property and the partner's owning type.
        /// The def passed in must have a non-null Reciprocal.
        /// </summary>
        private static void WriteReciprocal(string name, ReciprocatingPropDef def, XmlWriter writer)
        {
            writer.WriteStartElement(name);
            Write("property", def.Name, writer);
            Write("otherproperty", def.Reciprocal.Name, writer);
            WriteTypeRef("othertyperef", def.Reciprocal.Owner, writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Checks SimplePropDef, then EntityIndexPropDef, EntityPropDef, EntityVectorPropDef and
        /// ValueVectorPropDef, using the first cast that succeeds. Any other kind writes nothing.
        /// </summary>
        private static void WriteProperty(PropDef prop, XmlWriter writer)
        {
            var simple = prop as SimplePropDef;
            if (simple != null)
            {
                WriteProperty(simple, writer);
                return;
            }

            var index = prop as EntityIndexPropDef;
            if (index != null)
            {
                WriteProperty(index, writer);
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

            var valueVector = prop as ValueVectorPropDef;
            if (valueVector != null)
            {
                WriteProperty(valueVector, writer);
            }
        }

        /// <summary>
        /// The value type is stored by its AssemblyQualifiedName, which includes the assembly as
        /// well as the namespace-qualified type name.
        /// </summary>
        private static void WriteProperty(SimplePropDef prop, XmlWriter writer)
        {
            writer.WriteStartElement("simple");
            Write("name", prop.Name, writer);
            Write("fulltype", prop.ValueType.AssemblyQualifiedName, writer);
            Write("description", prop.Description, writer);
            Write("category", prop.Category, writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// The index records its key property name as an attribute. The indexed type is written as
        /// a child typeref, after all attributes.
        /// </summary>
        private static void WriteProperty(EntityIndexPropDef prop, XmlWriter writer)
        {
            writer.WriteStartElement("index");
            Write("name", prop.Name, writer);
            Write("key", prop.Key.Name, writer);
            Write("description", prop.Description, writer);
            Write("category", prop.Category, writer);
            WriteTypeRef("typeref", prop.IndexedEntityType, writer);
            writer.WriteEndElement();
        }

        private static void WriteProperty(EntityPropDef prop, XmlWriter writer)
        {
            writer.WriteStartElement("relation");
            Write("name", prop.Name, writer);
            Write("description", prop.Description, writer);
            Write("category", prop.Category, writer);
            WriteTypeRef("typeref", prop.RelatedType, writer);
            writer.WriteEndElement();
        }

        private static void WriteProperty(EntityVectorPropDef prop, XmlWriter writer)
        {
            writer.WriteStartElement("multirelation");
            Write("name", prop.Name, writer);
            Write("description", prop.Description, writer);
            Write("category", prop.Category, writer);
            WriteTypeRef("typeref", prop.ContainedEntityType, writer);
            writer.WriteEndElement();
        }

        private static void WriteProperty(ValueVectorPropDef prop, XmlWriter writer)
        {
            writer.WriteStartElement("multivalue");
            Write("name", prop.Name, writer);
            Write("description", prop.Description, writer);
            Write("category", prop.Category, writer);
            Write("fulltype", prop.ContainedType.AssemblyQualifiedName, writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Attributes come first, since child elements follow and no attribute may be written after
        /// them.
        /// </summary>
        private static void WriteTypeDef(TypeDef type, XmlWriter writer)
        {
            writer.WriteStartElement("type");
            Write("name", type.Name, writer);
            Write("fullname", GetFullName(type), writer);
            Write("description", type.Description, writer);
            Write("category", type.Category, writer);

            // The outer short element wraps one nested short element per ShortHand property, each
            // holding only the property name. It is omitted when the list is empty.
            if (type.ShortHand.Count > 0)
            {
                writer.WriteStartElement("short");
                foreach (var prop in type.ShortHand)
                {
                    writer.WriteStartElement("short");
                    Write("value", prop.Name, writer);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }

            foreach (var baseType in type.Bases)
                WriteTypeRef("base", baseType, writer);

            // Reciprocal links are written in a separate pass before the property elements, so all
            // reciprocal children precede all property children. Properties whose Reciprocal is
            // null get no link.
            foreach (var prop in type.Properties)
            {
                var reciprocating = prop as ReciprocatingPropDef;
                if (reciprocating != null && reciprocating.Reciprocal != null)
                    WriteReciprocal("reciprocal", reciprocating, writer);
            }
            foreach (var prop in type.Properties)
                WriteProperty(prop, writer);

            writer.WriteEndElement();
        }
    }
}
