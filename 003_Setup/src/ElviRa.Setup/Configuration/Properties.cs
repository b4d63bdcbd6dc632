using System.Collections.Specialized;
using System.Xml;

namespace ElviRa.Setup.Configuration
{
    /// <summary>Name/value pairs from the add elements ("key", "value") of a configuration node, which may be null.</summary>
    public class Properties : NameValueCollection
    {
        public Properties(XmlNode node)
        {
            if (node == null)
                return;
            foreach (XmlNode add in node.SelectNodes("add"))
                Add(add.Attributes["key"].Value, add.Attributes["value"].Value);
        }
    }
}
