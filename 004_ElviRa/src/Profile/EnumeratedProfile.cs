/*
 * Presents a profile's numbered children as an indexed, enumerable list whose length is stored as
 * the profile's own value. Children are looked up by a prefix plus the index, "Item" by default.
 * The count is parsed from the value at construction and kept in step whenever Value or Count is
 * set. The nested enumerator walks indexes 0 to Count - 1 through the indexer.
 */
using System;
using System.Collections;
using System.Globalization;

namespace ElviRa.Profile
{
    public class EnumeratedProfile : IProfile, IEnumerable
    {
        private class ChildNodeEnumerator : IEnumerator
        {
            private readonly EnumeratedProfile _profile;
            /// <summary>
            /// Starts before the first item, so the first MoveNext moves to index 0.
            /// </summary>
            private int _index = -1;

            public ChildNodeEnumerator(EnumeratedProfile profile)
            {
                _profile = profile;
            }

            public bool MoveNext()
            {
                ++_index;
                return _index < _profile.Count;
            }

            public void Reset()
            {
                _index = -1;
            }

            public Object Current
            {
                get { return _profile[_index]; }
            }
        }

        private readonly IProfile _baseprofile;
        private int _count;
        private string _prefix;

        public EnumeratedProfile(IProfile baseprofile, string prefix)
        {
            _prefix = prefix;
            _baseprofile = baseprofile;

            string value = _baseprofile.Value;
            // A missing or unparsable value leaves the count at 0.
            if (value != null)
            {
                try
                {
                    _count = Int32.Parse(value);
                }
// ReSharper disable EmptyGeneralCatchClause
                catch 
// ReSharper restore EmptyGeneralCatchClause
                {
                    // just ignore this
                }
            }
        }

        public EnumeratedProfile(IProfile baseprofile) : this(baseprofile, "Item")
        {
        }

        public string Path
        {
            get { return _baseprofile.Path; }
        }

        public string Name
        {
            get { return _baseprofile.Name; }
        }

        public string Value
        {
            get { return _baseprofile.Value; }
            set
            {
                // A value that does not parse as an integer resets the count to 0, but the value
                // is still stored unchanged in the base profile.
                try
                {
                    _count = Int32.Parse(value, CultureInfo.InvariantCulture); 
                }
                catch 
                {
                    _count = 0;
                } 
                _baseprofile.Value = value;
            }
        }

        public IProfile Parent
        {
            get { return _baseprofile.Parent; }
        }

        public IProfile this[string childpath]
        {
            get { return _baseprofile[childpath]; }
        }

        public int Count
        {
            get { return _count; }
            set
            {
                // Negative counts are rejected before any state changes.
                if (value < 0)
                    throw new ArgumentOutOfRangeException();
                _count = value;
                // A count of zero clears the stored value instead of writing "0".
                _baseprofile.Value = (_count > 0) ? _count.ToString(CultureInfo.InvariantCulture) : null;
            }
        }

        public IProfile this[int index]
        {
            // For example, index 3 with the default prefix reads the child "Item3"; the index is
            // not checked against Count.
            get { return _baseprofile[_prefix + index.ToString(CultureInfo.InvariantCulture)]; }
        }

        public IEnumerator GetEnumerator()
        {
            return new ChildNodeEnumerator(this);
        }
    }
}
