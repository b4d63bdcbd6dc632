using System.Collections.Generic;
using System.Linq;

namespace ElviRa
{
    /// <summary>
    /// The attributes query results are grouped on; Empty groups nothing.
    /// </summary>
    public class GroupBy
    {
        public static readonly GroupBy Empty = new GroupBy();

        private readonly IList<IAttributeDefinition> _terms;

        public GroupBy(params IAttributeDefinition[] terms)
        {
            _terms = terms;
        }

        public int Count => _terms.Count;

        public string Token => string.Join(",", _terms.Select(term => term.Token));
    }
}
