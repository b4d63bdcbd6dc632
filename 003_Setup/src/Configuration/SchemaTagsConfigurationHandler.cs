/*
 * Parses the schema tags configuration section into a string list holding the local name of each
 * child node. HasAll reports whether every requested tag is present.
 */
using System;
using System.Configuration;
using System.Collections;
using System.Xml;

namespace Setup.Configuration
{
	public class SchemaTagsConfigurationHandler: IConfigurationSectionHandler
	{
		public Object Create(Object parent, Object configContext, XmlNode section)
		{
			return new SchemaTags(section);
		}
	}

	internal class SchemaTags : StringList
	{
		public SchemaTags(System.Xml.XmlNode schematagsnode)
		{
			foreach (XmlNode node in schematagsnode)
			{
				Add(node.LocalName);
			}
		}

		/// <summary>
		/// This returns true for an empty sequence and stops at the first tag that is missing.
		/// </summary>
		public bool HasAll(IEnumerable tags)
		{
			foreach (string tag in tags)
				if (!Contains(tag))
					return false;

			return true;
		}
	}
}
