using System;
using System.Collections;
using System.Collections.Specialized;
using System.Text;
using ElviRa.Utility;

namespace ElviRa
{
    /// <summary>
    /// Value set with polarity: true means only the listed values match, false means all but the
    /// listed ones. A null list means an exists or not-exists test.
    /// </summary>
    public class FilterValues
    {
        protected bool _polarity;
        protected ArrayList _values = new ArrayList();

        public FilterValues(bool polarity)
        {
            _polarity = polarity;
        }
        public FilterValues(bool polarity, ICollection values) : this(polarity)
        {
            _values.AddRange(values);
        }

        public FilterValues(bool polarity, object value) : this(polarity)
        {
            // A collection is added element by element, not as one value.
            if (value is ICollection)
                _values.AddRange(value as ICollection);
            else
                _values.Add(value);
        }

        public bool Polarity => _polarity;

        public IList Values => _values == null ? null : ArrayList.ReadOnly(_values);

        /// <summary>
        /// On a negative set, including a value removes it from the exclusions; on a null list it
        /// starts a new positive set.
        /// </summary>
        public void Include(object value)
        {
            if (_values == null)
            {
                _values = new ArrayList();
                _polarity = true;
            }

            if (value is ICollection)
            {
                if (_polarity)
                {
                    _values.AddRange(value as ICollection);
                }
                else
                {
                    foreach (var i in value as ICollection)
                    {
                        _values.Remove(i);
                    }
                }
            }
            else
            {
                if (_polarity)
                {
                    _values.Add(value);
                }
                else
                {
                    _values.Remove(value);
                }
            }
        }

        /// <summary>
        /// Mirror of Include: on a positive set it removes, on a negative set it adds to the
        /// exclusions.
        /// </summary>
        public void Exclude(object value)
        {
            if (_values == null)
            {
                _values = new ArrayList();
                _polarity = false;
            }

            if (value is ICollection)
            {
                if (_polarity)
                {
                    foreach (var i in value as ICollection)
                    {
                        _values.Remove(i);
                    }
                }
                else
                {
                    _values.AddRange(value as ICollection);
                }
            }
            else
            {
                if (_polarity)
                {
                    _values.Remove(value);
                }
                else
                {
                    _values.Add(value);
                }
            }
        }

        public void Exists()
        {
            _polarity = true;
            _values = null;
        }

        public void NotExists()
        {
            _polarity = false;
            _values = null;
        }

        /// <summary>
        /// XOR flips membership for negative sets: with polarity false and values {a}, Returns(a)
        /// is false and Returns(b) true. Always false for exists tests.
        /// </summary>
        public bool Returns(object value) => _values != null && (_values.Contains(value) ^ (!_polarity));

        /// <summary>
        /// An empty positive set matches nothing; an empty negative set matches everything.
        /// </summary>
        public bool ReturnsNone => _values != null && _values.Count == 0 && _polarity;

        public bool ReturnsAll => _values != null && _values.Count == 0 && !_polarity;

        /// <summary>
        /// Throws if the list is null, as after Exists or NotExists.
        /// </summary>
        public void Remove(object value)
        {
            if (_values.Contains(value))
            {
                _values.Remove(value);
            }
        }

        public override bool Equals(object obj)
        {
            if (obj is not FilterValues values)
                return false;

            if (values.Polarity != Polarity)
                return false;

            if (Values == null && values.Values != null)
                return false;

            if (Values != null && values.Values == null)
                return false;

            if (Values == null)
                return true;

            // Compares as sets in both directions; order and counts are ignored.
            foreach (var val in Values)
            {
                if (!values.Values.Contains(val))
                {
                    return false;
                }
            }

            foreach (var val in values.Values)
            {
                if (!Values.Contains(val))
                {
                    return false;
                }
            }

            return true;
        }

        public override int GetHashCode() => HashCode.Hash(Polarity, Values == null ? 0 : 1);
    }

    public class QueryFind
    {
        private readonly AttributeSelection _fields;
        private readonly string _value;

        public QueryFind(AttributeSelection fields, string value)
        {
            _fields = fields;
            _value = value;
        }

        public QueryFind(IAttributeDefinition field, string value) : this(new AttributeSelection(), value)
        {
            _fields.Add(field);
        }

        public string Value => _value;

        public AttributeSelection Fields => _fields;
    }

    /// <summary>
    /// Filter settings as key/value pairs; string values with commas are stored as string arrays.
    /// </summary>
    public class FilterContext : ListDictionary
    {
        public FilterContext()
        {
        }

        public FilterContext(string token) : this()
        {
            FromToken(token);
        }

        public void FromToken(string token)
        {
            this.Clear();

            AddFilter(token);
        }

        public void Merge(string token)
        {
            AddFilter(token);
        }

        public void Merge(IDictionary dict)
        {
            if (dict == null) return;
            foreach (DictionaryEntry entry in dict)
            {
                this[entry.Key.ToString()] = entry.Value;
            }
        }

        public void Add(string key, object value)
        {
            if (value is string)
                value = ParseValue((string)value);
            base.Add(key, value);
        }

        public object this[string key]
        {
            get => base[key];
            set => base[key] = value is string ? ParseValue((string)value) : value;
        }

        /// <summary>
        /// Accepts either a JSON-style object or "key=value|key=value" text.
        /// </summary>
        private void AddFilter(string token)
        {
            if (token == null || token.Length == 0) return;
            if (AddJsonFilter(token)) return;

            string[] filterterms = token.Split('|');
            foreach (string term in filterterms)
            {
                AddFilterTerm(term);
            }
        }

        private bool AddJsonFilter(string token)
        {
            // JSON entries are stored through base, so their string values are not split on
            // commas.
            if (Lson.Default.Parse(token) is not IDictionary dict)
                return false;

            foreach (string key in dict.Keys)
            {
                base[key] = dict[key];
            }
            return true;
        }

        private void AddFilterTerm(string filter)
        {
            // Splits on the first '=' only, so values may contain '='; a term with no '=' throws
            // IndexOutOfRangeException.
            string[] filterpair = filter.Split(new[] { '=' }, 2);
            this[filterpair[0]] = filterpair[1];
        }

        public string Token => TextBuilder.Join(this, "|", EntryStringizer);

        private static string EntryStringizer(object e)
        {
            var entry = (DictionaryEntry)e;
            return entry.Key + "=" + UnparseValue(entry.Value);
        }

        /// <summary>
        /// Arrays are rejoined with commas, the reverse of ParseValue; "a,b" round-trips as "a,b".
        /// </summary>
        private static string UnparseValue(object value)
        {
            if (value == null)
                return string.Empty;
            if (value is string)
                return (string)value;
            if (value is IEnumerable)
                return TextBuilder.Join(value as IEnumerable, ",");
            return value.ToString();
        }

        private static object ParseValue(string value)
        {
            if (value != null && value.Length > 0)
            {
                var strings = value.Split(',');
                if (strings.Length > 1)
                {
                    return strings;
                }
            }
            return value;
        }
    }
}
