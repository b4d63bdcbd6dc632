/*
 * Lets code written against XmlWriter build nodes in an existing XmlDocument or element. Each
 * Write call creates the matching node through the owning document and appends it under _current,
 * a cursor that WriteStartElement moves down and WriteEndElement moves back up. Attribute values
 * build up in _attribute until WriteEndAttribute clears it. The _state field only reports progress
 * through WriteState, and no method refuses a call because of it. Character, raw, surrogate and
 * base64 output all end up in WriteString.
 */
using System;
using System.Xml;

namespace ElviRa {
	/// <summary>
	/// An XmlWriter that builds nodes straight into a document or element, so they are there as
	/// soon as they are written, without closing the writer.
	/// </summary>
	public class XmlNodeWriter : XmlWriter {
		private readonly XmlDocument _doc;
		private XmlNode _current;
		private XmlAttribute _attribute;
		private WriteState _state = WriteState.Start;

		/// <summary>
		/// With clear, the node's existing content is removed first.
		/// </summary>
		public XmlNodeWriter(XmlNode node, bool clear) {
			// An XmlDocument has no OwnerDocument, so when the node is itself a document, that
			// document creates the new nodes.
			_doc = node as XmlDocument ?? node.OwnerDocument;
			if (clear)
				node.RemoveAll();
			_current = node;
		}

		public override WriteState WriteState { get { return _state; } }

		public override void WriteStartDocument() { _state = WriteState.Prolog; }

		public override void WriteStartDocument(bool standalone) { _state = WriteState.Prolog; }

		public override void WriteEndDocument() {
			// Climbs through every open element to the first non-element ancestor. A writer begun
			// on an element inside a document therefore ends at the document.
			while (_current.ParentNode != null && _current.NodeType == XmlNodeType.Element)
				_current = _current.ParentNode;
			_state = WriteState.Start;
		}

		public override void WriteDocType(string name, string pubid, string sysid, string subset) {
			Append(_doc.CreateDocumentType(name, pubid, sysid, subset));
		}

		public override void WriteStartElement(string prefix, string localName, string ns) {
			// Without a namespace, the prefix is resolved against the cursor, and an empty prefix
			// gives the default namespace. Without a prefix, the prefix already bound to the
			// namespace is reused; no prefix is used when the cursor is not an element.
			if (ns == null)
				ns = _current.GetNamespaceOfPrefix(prefix ?? string.Empty);
			else if (prefix == null)
				prefix = _current.NodeType == XmlNodeType.Element ? _current.GetPrefixOfNamespace(ns) : string.Empty;
			XmlElement element = _doc.CreateElement(prefix, localName, ns);
			// The element is attached at once and becomes the cursor, so later attributes and
			// content go into it.
			_current.AppendChild(element);
			_current = element;
			_state = WriteState.Element;
		}

		public override void WriteEndElement() {
			_current = _current.ParentNode;
			// Back at a non-element such as the document, the state returns to Prolog; inside a
			// parent element, it is Content.
			_state = _current.NodeType == XmlNodeType.Element ? WriteState.Content : WriteState.Prolog;
		}

		public override void WriteFullEndElement() {
			XmlElement element = (XmlElement)_current;
			// Clearing IsEmpty makes the element save with a separate end tag even when it has no
			// children.
			if (!element.HasChildNodes)
				element.IsEmpty = false;
			WriteEndElement();
		}

		public override void WriteStartAttribute(string prefix, string localName, string ns) {
			// Namespace declarations are placed in the reserved xmlns namespace, whatever ns the
			// caller passed.
			if (prefix == "xmlns" || (prefix == null && localName == "xmlns"))
				ns = "http://www.w3.org/2000/xmlns/";
			// SetAttributeNode attaches the attribute at once and replaces any attribute of the
			// same name. Later WriteString calls add to its value.
			_attribute = _doc.CreateAttribute(prefix, localName, ns);
			((XmlElement)_current).SetAttributeNode(_attribute);
			_state = WriteState.Attribute;
		}

		public override void WriteEndAttribute() {
			_attribute = null;
			_state = WriteState.Element;
		}

		public override void WriteString(string text) {
			// Inside an attribute, text is appended to the attribute's value; otherwise it becomes
			// a text node under the cursor.
			if (_attribute != null)
				_attribute.Value += text;
			else
				Append(_doc.CreateTextNode(text));
		}

		public override void WriteCData(string text) { Append(_doc.CreateCDataSection(text)); }

		public override void WriteComment(string text) { Append(_doc.CreateComment(text)); }

		public override void WriteProcessingInstruction(string name, string text) {
			Append(_doc.CreateProcessingInstruction(name, text));
		}

		public override void WriteEntityRef(string name) { Append(_doc.CreateEntityReference(name)); }

		/// <summary>
		/// The character is stored as ordinary text, and the document escapes it as needed when
		/// saved.
		/// </summary>
		public override void WriteCharEntity(char ch) { WriteString(ch.ToString()); }

		public override void WriteWhitespace(string ws) {
			if (_attribute != null)
				_attribute.Value += ws;
			else
				Append(_doc.CreateWhitespace(ws));
		}

		public override void WriteSurrogateCharEntity(char lowChar, char highChar) {
			// The parameters arrive low surrogate first, so they are swapped to put the high
			// surrogate first in the string.
			WriteString(new string(new[] { highChar, lowChar }));
		}

		public override void WriteChars(char[] buffer, int index, int count) {
			WriteString(new string(buffer, index, count));
		}

		/// <summary>
		/// Raw data is added as a text node, as WriteString does, and is not parsed as markup.
		/// </summary>
		public override void WriteRaw(char[] buffer, int index, int count) {
			WriteString(new string(buffer, index, count));
		}

		public override void WriteRaw(string data) { WriteString(data); }

		public override void WriteBase64(byte[] buffer, int index, int count) {
			WriteString(Convert.ToBase64String(buffer, index, count));
		}

		public override void Flush() { }

		public override string LookupPrefix(string ns) {
			string prefix = _current.GetPrefixOfNamespace(ns);
			// GetPrefixOfNamespace returns an empty string both for the default namespace and for
			// an unbound one. An empty prefix is therefore returned only when the default
			// namespace really is ns; otherwise the result is null.
			return prefix.Length == 0 && _current.GetNamespaceOfPrefix(string.Empty) != ns ? null : prefix;
		}

		private void Append(XmlNode node) {
			_current.AppendChild(node);
			// Nodes added at document level while in Prolog keep that state; any other append
			// moves the state to Content.
			if (_state != WriteState.Prolog || _current.NodeType == XmlNodeType.Element)
				_state = WriteState.Content;
		}
	}
}
