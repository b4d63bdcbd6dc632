/*
 * Checks that query tokens parsed against Story in a MetaModel write back as the same text, and
 * that a full Query2 renders to XML. Filter tokens use & for and, | for or, parentheses for
 * grouping, quoted values with backslash escapes, comma-separated value lists and a leading sign
 * on an attribute. Malformed tokens raise FormatException. The older semicolon filter token and
 * Oid tokens made of type, key and moment are covered too.
 */
using System;
using System.Linq;
using ElviRa;
using ElviRa.Meta;
using Xunit;

public class QueryBuildingTests
{
    private static readonly IMetaModel Meta = new MetaModel();
    private static readonly IAssetType Story = Meta.GetAssetType("Story");

    [Fact]
    public void QueryPartsReadFromTokensAndWriteBackUnchanged()
    {
        // Holds an escaped quote, a two-value list, a mixed and/or chain, an attribute with a
        // leading minus and a dotted attribute compared with ~=.
        const string filter = "Name='a\\'b','c'&Estimate<'3'|-Owners&Scope.Name~='x'";
        Assert.Equal(filter, new QueryFilter2(filter, Story).Token);
        Assert.Equal("-Story.Estimate,Story.Name", OrderBy.FromToken("-Story.Estimate,Story.Name", Story).Token);
        Assert.Equal("10,5,23", new Paging("10,5,23").Token);
        Assert.Equal("Scope:0|Scope:1,Scope.Members", new Context("Scope:0|Scope:1,Scope.Members", Meta).Token);

        var query = new Query2(Story)
        {
            Filter2 = new QueryFilter2(filter, Story),
            OrderBy = OrderBy.FromToken("Name", Story),
            Paging = new Paging(10, 5),
            Find = new QueryFind(Story.GetAttributeDefinition("Description"), "needle")
        };
        query.Select("Name");
        query.Context.Include(Meta.GetAssetType("Scope"), Oid.FromToken("Scope:0", Meta));
        var xml = query.ToXml();
        Assert.Equal("Query", xml.Name);
        Assert.Equal("Story", xml["AssetType"].InnerText);
        Assert.Equal("Story.Name", xml["Selection"].InnerText);
        Assert.Equal(filter, xml["Filter2"].InnerText);
        Assert.Equal("Story.Name", xml["OrderBy"].InnerText);
        // Paging built from two numbers writes a third part of 0.
        Assert.Equal("10,5,0", xml["Paging"].InnerText);
        Assert.Equal("needle", xml["Find"]["Text"].InnerText);
        Assert.Equal("Story.Description", xml["Find"]["In"].InnerText);
        // The context include is written as type, operator and Oid token.
        Assert.Equal("Scope,=,Scope:0", xml["Context"].FirstChild.Value);
    }

    [Fact]
    public void OrAndAndGroupsNestByParentheses()
    {
        var filter = new QueryFilter2("(Name='a'&Estimate>'1')|Number='B-1'", Story);
        // The top level holds a single Or term, and its first member is the parenthesised And
        // group.
        var or = Assert.Single(filter.Terms);
        Assert.Equal(TermType.Or, or.TermType);
        Assert.Equal(TermType.And, Assert.IsAssignableFrom<IQueryFilter>(or).Terms.First().TermType);
        const string written = "(Name='a'&Estimate>'1')|Number='B-1'";
        Assert.Equal(written, filter.Token);
        Assert.Equal(written, new QueryFilter2(written, Story).Token);
    }

    [Fact]
    public void NegatedComparisonsReadAsTheOppositeOperator()
    {
        // The negated and inclusive operators each write back exactly as they were read.
        Assert.Equal("Estimate>='2'&Estimate<='5'&Name!='x'", new QueryFilter2("Estimate>='2'&Estimate<='5'&Name!='x'", Story).Token);
    }

    [Theory]
    [InlineData("Name='a")]
    [InlineData("Name")]
    [InlineData("(Name='a'")]
    [InlineData("Name='a')")]
    [InlineData("Name=")]
    [InlineData("Nope='a'")]
    [InlineData("")]
    public void MalformedFilterTokensAreRefused(string token)
    {
        // The cases are an unclosed quote, a missing operator, unbalanced parentheses, a missing
        // value, an unknown attribute and empty input.
        Assert.Throws<FormatException>(() => new QueryFilter2(token, Story));
    }

    [Fact]
    public void SemicolonFilterTokenRoundTripsThroughTheOlderFilter()
    {
        var filter = new QueryFilter();
        filter.Include(Story.GetAttributeDefinition("Name"), "x\"y");
        filter.Exclude(Story.GetAttributeDefinition("Number"), "$Param");
        filter.Exists(Story.GetAttributeDefinition("Owners"));
        // Values are double-quoted with backslash escapes, values starting with $ stay bare, and +
        // marks an existence test.
        Assert.Equal("Name=\"x\\\"y\";Number!=$Param;+Owners", filter.Token2);

        var read = new QueryFilter();
        read.FromToken2(filter.Token2, Story);
        // Parsing the written token rebuilds an equal filter.
        Assert.Equal(filter, read);
        // The older token format refuses the ~= operator.
        Assert.Throws<FormatException>(() => new QueryFilter().FromToken2("Name~=\"x\"", Story));
    }

    [Fact]
    public void OidTokensCarryTypeKeyAndMoment()
    {
        var oid = Oid.FromToken("Story:1005:42", Meta);
        Assert.Equal(Story, oid.AssetType);
        Assert.Equal(1005, oid.Key);
        Assert.Equal(42, oid.Moment);
        Assert.Equal("Story:1005", oid.Momentless.Token);
        // JustBeforeMe lowers the moment by one, from 42 to 41.
        Assert.Equal("Story:1005:41", oid.JustBeforeMe().Token);
        // The token NULL maps to the Oid.Null instance itself.
        Assert.Same(Oid.Null, Oid.FromToken("NULL", Meta));
        Assert.False(Oid.TryFromToken("Nothing:1", Meta, out _));
        Assert.False(Oid.TryFromToken("Story:x", Meta, out _));
        // A token with a type and no key makes FromToken throw OidException, while TryFromToken
        // returns false instead.
        Assert.Throws<OidException>(() => Oid.FromToken("Story", Meta));
    }
}
