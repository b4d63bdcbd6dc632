/*
 * Parses the editions configuration section into a collection of Edition entries for the current
 * product. Each edition holds Fixups groups, one per file, and each group holds Fixup items with
 * an XPath and a value. Each collection wraps an ArrayList filled only in its constructor and
 * exposes it through ICollection, so consumers can count, copy and enumerate but not add.
 */
using System;
using System.Configuration;
using System.Collections;
using System.Xml;

namespace Setup.Configuration
{
    public class EditionsConfigurationHandler : IConfigurationSectionHandler
    {
        public Object Create(Object parent, Object configContext, XmlNode section)
        {
            return new Editions(section);
        }
    }

    internal class Editions : ICollection
    {
        private ArrayList _editions = new ArrayList();

        public Editions(XmlNode editionsnode)
        {
            // Only direct children named Edition are read, and other nodes are ignored.
            foreach (XmlNode node in editionsnode)
            {
                if (node.LocalName == "Edition")
                {
                    Edition edition = new Edition(node);
                    // Editions for other products are dropped, so an edition is visible only when
                    // its product attribute matches NewProduct.Name exactly, and Count is 0 when
                    // none match.
                    if (EnterpriseSetupBase.NewProduct.Name == edition.Product)
                        _editions.Add(edition);
                }
            }
        }

        #region ICollection Members

        public int Count
        {
            get { return _editions.Count; }
        }

        public object SyncRoot
        {
            get { return _editions.SyncRoot; }
        }

        public bool IsSynchronized
        {
            get { return _editions.IsSynchronized; }
        }

        public void CopyTo(Array array, int index)
        {
            _editions.CopyTo(array, index);
        }

        #endregion

        #region IEnumerable Members

        public System.Collections.IEnumerator GetEnumerator()
        {
            return _editions.GetEnumerator();
        }

        #endregion

        /// <summary>
        /// The index is passed straight to the ArrayList, so an index outside 0 to Count-1 throws.
        /// </summary>
        public Edition this[int index]
        {
            get { return (Edition)_editions[index]; }
        }

        /// <summary>
        /// This is a linear scan that returns the first edition whose Key matches, or null when
        /// none does.
        /// </summary>
        public Edition this[string key]
        {
            get
            {
                foreach (Edition edition in _editions)
                    if (edition.Key == key)
                        return edition;
                return null;
            }
        }
    }

    internal class Edition : ICollection
    {
        public readonly string Name;
        public readonly string Key;
        public readonly string Product;
        public readonly string ToolTip;

        private readonly ArrayList _fixupslist = new ArrayList();

        public Edition(XmlNode editionnode)
        {
            // All four attributes are required, because a missing one gives a null attribute and
            // this line throws NullReferenceException.
            Name = editionnode.Attributes["name"].Value;
            Key = editionnode.Attributes["key"].Value;
            Product = editionnode.Attributes["product"].Value;
            ToolTip = editionnode.Attributes["tooltip"].Value;
            // Fixups groups keep their document order, and child nodes with other names are
            // skipped.
            foreach (XmlNode node in editionnode.ChildNodes)
                if (node.LocalName == "Fixups")
                    _fixupslist.Add(new Fixups(node));
        }

        #region ICollection Members

        public int Count
        {
            get { return _fixupslist.Count; }
        }

        public object SyncRoot
        {
            get { return _fixupslist.SyncRoot; }
        }

        public bool IsSynchronized
        {
            get { return _fixupslist.IsSynchronized; }
        }

        public void CopyTo(Array array, int index)
        {
            _fixupslist.CopyTo(array, index);
        }

        #endregion

        #region IEnumerable Members

        public System.Collections.IEnumerator GetEnumerator()
        {
            return _fixupslist.GetEnumerator();
        }

        #endregion
    }

    internal class Fixups : ICollection
    {
        public string Filename;

        private readonly ArrayList _fixups = new ArrayList();

        public Fixups(XmlNode fixupsnode)
        {
            // The file attribute names the file these fixups apply to, and it is required in the
            // same way as the edition attributes.
            Filename = fixupsnode.Attributes["file"].Value;
            foreach (XmlNode node in fixupsnode.ChildNodes)
                if (node.LocalName == "Fixup")
                    _fixups.Add(new Fixup(node));
        }

        #region ICollection Members

        public int Count
        {
            get { return _fixups.Count; }
        }

        public object SyncRoot
        {
            get { return _fixups.SyncRoot; }
        }

        public bool IsSynchronized
        {
            get { return _fixups.IsSynchronized; }
        }

        public void CopyTo(Array array, int index)
        {
            _fixups.CopyTo(array, index);
        }

        #endregion

        #region IEnumerable Members

        public System.Collections.IEnumerator GetEnumerator()
        {
            return _fixups.GetEnumerator();
        }

        #endregion
    }

    internal class Fixup
    {
        public readonly string XPath;
        public readonly string Value;

        public Fixup(XmlNode fixupnode)
        {
            // Both attributes are required, and they are stored as the raw strings from the file.
            XPath = fixupnode.Attributes["xpath"].Value;
            Value = fixupnode.Attributes["value"].Value;
        }
    }
}
