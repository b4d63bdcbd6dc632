/*
 * Holds a query's result list and defines Rank, a sortable position value. QueryResult pairs the
 * query with its AssetList, forwards TotalAvailable to that list, and GetOnlyAsset demands exactly
 * one result. Rank stores an index number plus an offset of -1, 0 or +1 meaning just before, at or
 * just after that index. It parses strings such as 5+ or 5- and orders by number, then by offset.
 */
using System;
using System.Globalization;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa
{
    public class QueryResult : IQueryResult
    {
        public readonly IQuery2 Query;

        public AssetList Assets { get; set; }

        /// <summary>
        /// Reads and writes go through Assets, so setting TotalAvailable while Assets is null
        /// throws NullReferenceException; that is why the full constructor assigns Assets first.
        /// </summary>
        public int TotalAvailable { get => Assets.TotalAvailable; set => Assets.TotalAvailable = value; }

        public QueryResult()
        {
        }

        public QueryResult(IQuery2 query, AssetList assets, int totalavailable)
        {
            Query = query;
            Assets = assets;
            TotalAvailable = totalavailable;
        }

        public virtual Asset GetOnlyAsset() =>
            Assets.Count switch
            {
                0 => throw new AssetMissingException(),
                1 => Assets[0],
                _ => throw new NotOnlyAssetException(Assets.Count)
            };
    }

    public sealed class Rank : IComparable
    {
        private readonly int _ranknumber;
        private readonly int _offset;  // before or after
        
        private Rank(int ranknumber, int offset)
        {
            _ranknumber = ranknumber;
            _offset = offset;
        }

        public Rank(int ranknumber) : this(ranknumber, 0) { }

        /// <summary>
        /// Accepts another Rank (copied), DB.Null (placed last with Int32.MaxValue), a string, or
        /// an IConvertible converted with Convert.ToInt32; any other object leaves rank 0 with no
        /// offset.
        /// </summary>
        public Rank(object o)
        {
            if (o is Rank move)
            {
                _ranknumber = move._ranknumber;
                _offset = move._offset;
            }
            else if (o == DB.Null)
            {
                _ranknumber = Int32.MaxValue;  // put at end
            }
            else if (o is string ostr)
            {
                // string representations start with the index number, and optionally end with a - or + for before or after
                if (ostr.EndsWithOrdinal("+"))
                {
                    // e.g. "12+" gives rank 12 with offset 1 and "12-" gives rank 12 with offset
                    // -1; a non-numeric remainder makes Int32.Parse throw FormatException.
                    _ranknumber = Int32.Parse(ostr.TrimEnd('+'), CultureInfo.InvariantCulture);
                    _offset = 1;
                }
                else if (ostr.EndsWithOrdinal("-"))
                {
                    _ranknumber = Int32.Parse(ostr.TrimEnd('-'), CultureInfo.InvariantCulture);
                    _offset = -1;
                }
                else
                {
                    _ranknumber = Int32.Parse(ostr, CultureInfo.InvariantCulture);
                }
            }
            else if (o is IConvertible)
            {
                _ranknumber = Convert.ToInt32(o);
            }
        }

        ///<summary> Imagine this rank is a name at a index, this rank is the one before it in the array </summary>
        public Rank Before => new Rank(_ranknumber, IsAfter ? 0 : -1);

        ///<summary> Imagining this rank is a name at a position in the array, this is the name after it </summary>
        public Rank After => new Rank(_ranknumber, IsBefore ? 0 : 1);

        /// <summary>
        /// Before and After step one place toward the neighbour, e.g. 5+ .Before is 5 and 5.Before
        /// is 5-; After works the same way in the other direction.
        /// </summary>
        public bool IsBefore => _offset < 0;

        public bool IsAfter => _offset > 0;

        /// <summary>
        /// Matches the string constructor's format, so parsing this output restores the same rank;
        /// offset 0 prints just the number.
        /// </summary>
        public override string ToString() => _ranknumber.ToString(CultureInfo.InvariantCulture) + (IsAfter ? "+" : IsBefore ? "-" : null);

        public static explicit operator int(Rank r) => r._ranknumber;

        public bool Equals(Rank other) => (object)other != null && _ranknumber == other._ranknumber && _offset == other._offset;

        public override bool Equals(object other) => Equals(other as Rank);

        /// <summary>
        /// Shifting the number left and adding the offset keeps 5-, 5 and 5+ apart, giving 9, 10
        /// and 11.
        /// </summary>
        public override int GetHashCode() => (_ranknumber << 1) + _offset;

        #region IComparable
        
        int IComparable.CompareTo(object obj)
        {
            try
            {
                var r = (Rank)obj;
                // Orders by rank number and breaks ties by offset, so 5- < 5 < 5+ < 6-; a null
                // argument compares as smaller than this, and a non-Rank argument becomes
                // ArgumentException.
                return (object)r != null ? (_ranknumber != r._ranknumber) ? _ranknumber.CompareTo(r._ranknumber) : _offset.CompareTo(r._offset) : 1;
            }
            catch (InvalidCastException ex)
            {
                throw new ArgumentException("Rank can only compare to another Rank", ex);
            }
        }

        /// <summary>
        /// Uses the static object.Equals, which handles null on either side and then calls the
        /// overridden Equals.
        /// </summary>
        public static bool operator ==(Rank a, Rank b) => Equals(a, b);

        public static bool operator !=(Rank a, Rank b) => !(a == b);

        /// <summary>
        /// The comparison operators call CompareTo on the left operand, so that operand must not be
        /// null.
        /// </summary>
        public static bool operator <(Rank a, Rank b) => ((IComparable)a).CompareTo(b) < 0;

        public static bool operator <=(Rank a, Rank b) => ((IComparable)a).CompareTo(b) <= 0;

        public static bool operator >(Rank a, Rank b) => ((IComparable)a).CompareTo(b) > 0;

        public static bool operator >=(Rank a, Rank b) => ((IComparable)a).CompareTo(b) >= 0;
        #endregion
    }
}
