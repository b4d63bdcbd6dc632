/*
 * Reads profile values from an XML file or stream into a loader callback. The root argument is a
 * slash-separated element path, with leading slashes ignored, found by descending through matching
 * child elements. From that element on, each element's "value" attribute is passed to the callback
 * under a profile path built from the nested element names, with the found element mapped to the
 * profile root. The callback is held only for the duration of Load.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using ElviRa.Utility;

namespace ElviRa.Profile.XML
{
    public class XmlProfileLoader : ProfileLoader
    {
        private readonly string _filename;
        private readonly Stream _stream;
        private readonly string _root;
        private LoadValueDelegate _loadValue;

        public XmlProfileLoader(string filename, string root)
        {
            _filename = filename;
            _root = root.TrimStart('/');
        }

        public XmlProfileLoader(Stream stream, string root)
        {
            _stream = stream;
            _root = root.TrimStart('/');
        }

        public override void Load(LoadValueDelegate loadValue)
        {
            _loadValue = loadValue;
            // A supplied stream is read as given; otherwise the file is opened read-only, allowing
            // other readers, and closed after loading.
            if (_stream != null)
            {
                LoadFromStream(_stream);
            } 
            else
            {
                using (Stream stream = new FileStream(_filename, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    LoadFromStream(stream);
                }
            }
            _loadValue = null;
        }
        
        private void LoadFromStream(Stream stream)
        {
            using (var reader = new XmlTextReader(stream))
            {
                // Clearing the resolver stops the reader from fetching external resources such as
                // DTDs.
                reader.XmlResolver = null;
                reader.MoveToContent();
                if (FindElement(reader, _root))
                {
                    LoadElement(reader, ProfilePath.RootPath);
                }
            }
        }

        private static bool FindElement(XmlReader reader, string pathToFind)
        {
            // Each pass takes one name off the path into head, enters the current element, and
            // skips children until an element named head. An empty element or reaching the end tag
            // means the path is not found. With an empty root, the document element itself is
            // loaded as the profile root.
            while (pathToFind.Length > 0)
            {
                if (reader.IsEmptyElement)
                    return false;

                string head;
                TextBuilder.SplitSuffix(pathToFind, '/', out head, out pathToFind);

                reader.ReadStartElement(); // Consume the start tag
                while (reader.NodeType != XmlNodeType.Element ||
                       reader.LocalName != head)
                {
                    if (reader.NodeType == XmlNodeType.EndElement)
                        return false;
                    reader.Skip();
                }
            }
            return true;
        }

        private void LoadElement(XmlReader reader, ProfilePath path)
        {
            // Values are recorded before children, so a parent's value reaches the callback first.
            // Elements without a value attribute add nothing themselves, but their children are
            // still loaded.
            String value = reader.GetAttribute("value");
            if (value != null)
                _loadValue(path, String.Intern(value));
            if (reader.IsEmptyElement)
                return;
            // Reads up to this element's end tag; text, comments and other non-element nodes are
            // passed over.
            while (reader.Read() && (reader.NodeType != XmlNodeType.EndElement))
            {
                if (reader.NodeType == XmlNodeType.Element)
                    LoadElement(reader, path.GetChild(reader.LocalName));
            }
        }
    }
}
