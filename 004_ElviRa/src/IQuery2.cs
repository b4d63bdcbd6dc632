/*
 * Declares the read surface of an asset query: the asset type queried, an optional root Oid with
 * its root and parent relations, the attribute selection, two kinds of filter with a filter
 * context, find, ordering, paging and grouping, and nested subqueries, group queries and
 * subselects. The moment slice and four flags have setters; every other property is read-only. The
 * query can also add included or excluded values per attribute and write itself as XML, to a
 * writer or as a node. IQueryResult carries the list of assets a result holds.
 */
using System.Collections.Generic;
using System.Xml;

namespace ElviRa
{
    /// <summary>
    /// A query over assets as the services read it; <see cref="Query2"/> is the one kind.
    /// </summary>
    public interface IQuery2
    {
        IAssetType AssetType { get; }
        Oid RootOid { get; }
        IAttributeDefinition RootRelation { get; }
        IAttributeDefinition ParentRelation { get; }
        bool Recursive { get; }
        AttributeSelection Selection { get; }
        QueryContext Context { get; }
        QueryFilter Filter { get; }
        QueryFilter2 Filter2 { get; }
        FilterContext FilterContext { get; }
        QueryFind Find { get; }
        OrderBy OrderBy { get; }
        Paging Paging { get; }
        GroupBy GroupBy { get; }
        IQuery2 SubQuery { get; }
        IEnumerable<IQuery2> GroupQueries { get; }
        IEnumerable<IQuery2> SubSelects { get; }
        object MomentSlice { get; set; }
        bool ConsiderDeleted { get; set; }
        bool IsHistorical { get; set; }
        bool NeedTotal { get; set; }
        bool ConsiderActivityStream { get; set; }
        string Token { get; }

        IQuery2 SubSelect(IAttributeDefinition relation);
        void Include(IAttributeDefinition attributeDefinition, object value);
        void Exclude(IAttributeDefinition attributeDefinition, object value);
        void ToXml(XmlWriter writer);
        XmlNode ToXml();
    }

    public interface IQueryResult
    {
        AssetList Assets { get; set; }
    }
}
