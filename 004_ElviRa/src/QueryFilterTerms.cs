using System.Collections;
using System.Collections.Generic;

namespace ElviRa
{
    public enum TermType
    {
        And,
        Or,
        Attribute,
        Entry
    }

    /// <summary>
    /// A node of a filter: an and-group, an or-group or one attribute term.
    /// </summary>
    public interface IQueryFilterTerm
    {
        TermType TermType { get; }
        string Token { get; }
    }

    public interface IQueryFilter
    {
        ICollection<IQueryFilterTerm> Terms { get; }
    }

    /// <summary>
    /// A comparison on one attribute; its polarity and values are those of the FilterValues it is.
    /// Params name filter-context entries that supply further values.
    /// </summary>
    public interface IAttributeTerm
    {
        IAttributeDefinition Definition { get; }
        OpType OpType { get; }
        IList Params { get; }
    }
}
