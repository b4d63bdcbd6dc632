/*
 * Applies a list of XPath edits to one XML file as an undoable install step. Execute snapshots the
 * file's bytes, then handles each change in turn: a null value deletes every matching node, and
 * any other value is written to the node that Ensure finds or builds. The file is saved once,
 * after all changes. Rollback writes the snapshot back. FixupWebConfig reuses the same engine for
 * web.config, putting a shared dictionary's entries ahead of the changes added directly.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace ElviRa.Setup.Install
{
    /// <summary>
    /// Sets values in an XML file by XPath. A path that matches nothing is created, element by element
    /// ("add[@key='x']" makes an add element with key x); a null value removes what the path matches.
    /// </summary>
    public class ModifyXmlFile : InstallStep
    {
        static readonly Regex Segment = new Regex(@"^([\w.:-]+)(?:\[@([\w.:-]+)='([^']*)'\])?$");

        readonly string _path;
        /// <summary>
        /// Kept as a list, not a dictionary, so changes run in the order they were added and one
        /// XPath may appear more than once.
        /// </summary>
        readonly List<KeyValuePair<string, string>> _changes = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Stays null until Execute has read the file, and Rollback uses that to tell whether there
        /// is anything to restore.
        /// </summary>
        byte[] _original;

        public ModifyXmlFile(string path) { _path = path; }

        public override string Description { get { return "Update " + _path; } }

        public void Add(string xpath, string value) { _changes.Add(new KeyValuePair<string, string>(xpath, value)); }

        protected virtual IEnumerable<KeyValuePair<string, string>> Changes { get { return _changes; } }

        protected override void Execute()
        {
            // The bytes are taken before any edit. Because Run records the step before Execute, a
            // failure partway through still lets Rollback put back the exact original file.
            _original = File.ReadAllBytes(_path);
            // PreserveWhitespace keeps the file's layout when it is saved again.
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.Load(_path);
            foreach (var change in Changes)
            {
                if (change.Value == null)
                {
                    foreach (XmlNode node in doc.SelectNodes(change.Key))
                    {
                        // An attribute is not a child of its element, so it has to be removed
                        // through the owner's attribute collection; every other node is removed
                        // from its parent.
                        if (node is XmlAttribute)
                            ((XmlAttribute)node).OwnerElement.Attributes.Remove((XmlAttribute)node);
                        else
                            node.ParentNode.RemoveChild(node);
                    }
                }
                else
                {
                    XmlNode node = Ensure(doc, change.Key);
                    if (node is XmlAttribute)
                        node.Value = change.Value;
                    else
                        node.InnerText = change.Value;
                }
            }
            doc.Save(_path);
        }

        protected override void Rollback()
        {
            if (_original != null)
                File.WriteAllBytes(_path, _original);
        }

        static XmlNode Ensure(XmlDocument doc, string xpath)
        {
            XmlNode node = doc.SelectSingleNode(xpath);
            if (node != null)
                return node;
            int cut = xpath.LastIndexOf('/');
            string parentPath = xpath.Substring(0, cut).TrimEnd('/');
            // An empty parent path means the segment sits directly under the root, so the document
            // element is used as its parent.
            var parent = (XmlElement)(parentPath == "" ? doc.DocumentElement : Ensure(doc, parentPath));
            string name = xpath.Substring(cut + 1);
            if (name.StartsWith("@"))
                return parent.Attributes.Append(doc.CreateAttribute(name.Substring(1)));
            Match m = Segment.Match(name);
            if (!m.Success)
                throw new ArgumentException("Cannot create the XML node for " + xpath);
            XmlElement element = doc.CreateElement(m.Groups[1].Value);
            if (m.Groups[2].Success)
                element.SetAttribute(m.Groups[2].Value, m.Groups[3].Value);
            return parent.AppendChild(element);
        }
    }

    /// <summary>Applies the web.config fixups collected by the other steps; the dictionary is read when the step runs.</summary>
    public class FixupWebConfig : ModifyXmlFile
    {
        readonly IDictionary _fixups;
        readonly string _appVirtualRoot;

        public FixupWebConfig(string webDir, IDictionary fixups, string appVirtualRoot) : base(Path.Combine(webDir, "web.config"))
        {
            _fixups = fixups;
            _appVirtualRoot = appVirtualRoot;
        }

        public override string Description { get { return "Configure web.config of " + _appVirtualRoot; } }

        /// <summary>
        /// The dictionary is read only when this step runs, so fixups added to it by steps built
        /// later still reach the file. Its entries come before the changes added through Add.
        /// </summary>
        protected override IEnumerable<KeyValuePair<string, string>> Changes
        {
            get
            {
                foreach (DictionaryEntry fixup in _fixups)
                    yield return new KeyValuePair<string, string>((string)fixup.Key, (string)fixup.Value);
                foreach (var change in base.Changes)
                    yield return change;
            }
        }
    }
}
