/*
 * Wraps a profile so that its children, named in a comma-separated listing value, can be
 * enumerated, counted and indexed. The listing is read from the child named after the base profile
 * plus "Children", then from numbered continuations "Children1", "Children2" and so on, stopping
 * at the first one without a value. The resolved child profiles are built once and cached. All
 * other IProfile members pass straight through to the base profile.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.Profile
{
    public class ChildEnumeratingProfile : IProfile, IEnumerable<IProfile>
    {
        private IProfile _baseprofile;
        private IProfile[] _children;

        public ChildEnumeratingProfile(IProfile baseprofile)
        {
            _baseprofile = baseprofile;
        }

        private string ChildListingName
        {
            get { return _baseprofile.Name + "Children"; }
        }

        private string ChildListing
        {
            get
            {
                string listing = _baseprofile[ChildListingName].Value;

                // Continuation entries are appended with commas: for a base profile "Menu" with
                // MenuChildren = "a,b" and MenuChildren1 = "c", the listing is "a,b,c".
                for (int i = 1;; ++i)
                {
                    string c = _baseprofile[ChildListingName + i.ToString()].Value;
                    if (c == null)
                        break;
                    listing += "," + c;
                }

                // When no listing value exists at all, the empty string makes ChildNames return an
                // empty array.
                return listing ?? String.Empty;
            }
        }

        private string[] ChildNames
        {
            get
            {
                string childlisting = ChildListing;
                return childlisting.Length == 0 ? new string[] {} : childlisting.Split(',');
            }
        }

        private IProfile[] Children
        {
            get
            {
                // The array is built on first use and never refreshed, so later changes to the
                // listing are not seen through this wrapper.
                if (_children == null)
                {
                    var names = ChildNames;
                    var children = new IProfile[names.Length];

                    for (int i = 0; i < names.Length; ++i)
                        children[i] = _baseprofile[names[i]];

                    _children = children;
                }

                return _children;
            }
        }

        public IEnumerator<IProfile> GetEnumerator()
        {
            return ((IEnumerable<IProfile>) Children).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return Children.GetEnumerator();
        }

        public IProfile this[int index]
        {
            get { return Children[index]; }
        }

        public int Count
        {
            get { return Children.Length; }
        }

        public IProfile this[string childpath] { get { return _baseprofile[childpath]; } }

        public string Path
        {
            get { return _baseprofile.Path; }
        }
        public string Value
        {
            get
            {
                return _baseprofile.Value;
            }
            set
            {
                _baseprofile.Value = value;
            }
        }
        public string Name
        {
            get { return _baseprofile.Name; }
        }
        public IProfile Parent
        {
            get { return _baseprofile.Parent; }
        }
    }
}
