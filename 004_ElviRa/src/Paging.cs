/*
 * Holds a result window: a start index, a page size and an optional total count. It can also
 * produce the neighbouring windows. The constructors reject negative values, while the Start and
 * Size setters clamp instead of throwing. Next, Previous, First and Last each return a new Paging
 * and leave this one unchanged. Token writes "start,size,total", and the string constructor reads
 * that comma form back with the total optional.
 */
using System;

namespace ElviRa
{
    public class Paging
    {
        #region Fields

        private int _start;
        private int _size;
        private int _total;

        #endregion


        #region Constructors

        /// <summary>
        /// The default window starts at 0 with size int.MaxValue, which is exactly the state
        /// IsDefault reports.
        /// </summary>
        public Paging() : this(0, int.MaxValue, 0)
        {
        }

        public Paging(int start, int size) : this(start, size, 0)
        {
        }

        public Paging(int start, int size, int total)
        {
            if (start < 0)
            {
                throw new ArgumentOutOfRangeException("Page Start", "Must be non-negative");
            }

            if (size < 0)
            {
                throw new ArgumentOutOfRangeException("Page Size", "Must be non-negative");
            }

            if (total < 0)
            {
                throw new ArgumentOutOfRangeException("Page Total", "Must be non-negative");
            }

            this._start = start;
            this._size = size;
            this._total = total;
        }

        /// <summary>
        /// Needs at least two comma-separated integers, and the parsed values are not range-checked
        /// here. For example, "20,10" gives start 20, size 10 and total 0, while "20,10,55" also
        /// sets total 55.
        /// </summary>
        public Paging(string token)
        {
            string[] parts = token.Split(',');
            this._start = int.Parse(parts[0]);
            this._size = int.Parse(parts[1]);
            if (parts.Length > 2)
            {
                this._total = int.Parse(parts[2]);
            }
            else
            {
                this._total = 0;
            }
        }

        #endregion

        #region Definitions

        /// <summary>
        /// The first asset index to include in the results.
        /// </summary>
        public int Start
        {
            get { return this._start; }
            set { this._start = Math.Max(value, 0); }
        }

        /// <summary>
        /// The maximum number of assets to return.
        /// </summary>
        public int Size
        {
            get { return this._size; }
            // Setting Size through the property gives at least 1, although the constructors accept
            // 0.
            set { this._size = Math.Max(value, 1); }
        }

        /// <summary>
        /// The total number of available assets in this query.
        /// </summary>
        public int Total
        {
            get { return this._total; }
            set { this._total = value; }
        }

        public int TotalPages
        {
            get
            {
                if (Size == 0)
                {
                    return 1;
                }

                // Ceiling division is done in long so that Total + Size - 1 cannot overflow int.
                // For example, Total 25 and Size 10 give (25 + 9) / 10 = 3 pages.
                return (int)(((long)Total + Size - 1) / Size);
            }
        }

        public bool IsDefault
        {
            get
            {
                return this._start == 0 && this._size == int.MaxValue;
            }
        }

        #endregion

        #region Stock Methods

        public Paging Next()
        {
            // With a known total, if the next start would pass the last index, the last page is
            // returned instead. For example, Start 20, Size 10 and Total 25 give 30 > 24, so
            // Last() returns start 20.
            if (Total > 0 && Start + Size > Total - 1)
            {
                return Last();
            }

            return new Paging(Start + Size, Size, Total);
        }

        public Paging Previous()
        {
            // The start is clamped at 0, so from Start 5 with Size 10 the previous page starts at
            // 0.
            int prevstart = Start - Size;
            if (prevstart < 0)
            {
                prevstart = 0;
            }

            return new Paging(prevstart, Size, Total);
        }

        public Paging Last()
        {
            if (Total == 0)
            {
                // With no known total, the last page is the first page, and the result carries
                // total 0.
                return new Paging(0, Size);
            }

            // Rounds the last index down to a multiple of Size. For example, Total 25 and Size 10
            // give (24 / 10) * 10 = 20.
            int laststart = ((Total - 1) / Size) * Size;
            return new Paging(laststart, Size, Total);
        }

        public Paging First()
        {
            return new Paging(0, Size, Total);
        }

        #endregion

        #region Public Methods

        public string Token
        {
            get
            {
                return Start + "," + Size + "," + Total;
            }
        }
        #endregion End Public Methods
    }
}
