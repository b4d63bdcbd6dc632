/*
 * Parses the static content configuration section. It builds the Properties child and collects the
 * text of each Folder child, in document order. Callers get the folders only as a read-only view.
 */
using System.Configuration;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace Setup.Configuration
{
    public class StaticContentConfigurationHandler : IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section)
        {
            return new StaticContent(section);
        }
    }

    class StaticContent
    {
        public readonly ElviRa.Setup.Configuration.Properties Properties;
        private readonly List<string> _folders = new List<string>();

        public StaticContent(XmlNode staticcontentnode)
        {
            Properties = new ElviRa.Setup.Configuration.Properties(staticcontentnode.SelectSingleNode("Properties"));

            foreach (XmlNode node in staticcontentnode)
            {
                // Only child nodes named Folder add entries, so the Properties node and any others
                // are skipped here.
                if(node.LocalName == "Folder")
                    _folders.Add(node.InnerText);
            }
        }

        public IList<string> Folders
        {
            // This is a read-only wrapper over the internal list, so callers cannot change the
            // folders.
            get { return _folders.AsReadOnly(); }
        }
    }
}
