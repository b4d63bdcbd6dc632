/*
 * Tests the static CubeQuery helpers that turn assets into DataTables for charts. A time dimension
 * is a table of numbered slices with Begin, End and Display columns. The sum helpers bucket
 * retrieved asset values into those slices, or group them by attributes. Other helpers draw ideal
 * lines, find a date's slice, turn a query into a table, and narrow a query to a dimension's date
 * range. Assets are saved through a Services built over a fresh meta model, and CreateActuals
 * seeds two members and four dated actuals shared by several tests.
 */
using System;
using System.Data;
using System.Linq;
using ElviRa;
using ElviRa.Meta;
using Xunit;
using static ElviRa.CubeQuery;

public class CubeQueryTests
{
    private readonly IMetaModel _meta = new MetaModel();
    private readonly Services _services;

    public CubeQueryTests()
    {
        _services = new Services(_meta, null, null, Oid.Null);
    }

    /// <summary>
    /// Builds January 2024 dates, optionally with an hour, so that events falling mid-day can be
    /// checked against slice boundaries.
    /// </summary>
    private static DateTime Jan(int day, int hour = 0) => new DateTime(2024, 1, day, hour, 0, 0);

    private IAttributeDefinition Def(string token) => _meta.GetAttributeDefinition(token);

    /// <summary>
    /// Returns the momentless oid so that it compares equal to relation values read back from
    /// queries.
    /// </summary>
    private Oid Create(string type, params (string name, object value)[] values) => _services.Save(AssetHost.NewAsset(_meta, type, values)).Momentless;

    private AssetList Retrieve(Query2 query) => _services.Retrieve(query).Assets;

    private Query2 Actuals()
    {
        var query = new Query2(_meta.GetAssetType("Actual"));
        query.Select(Def("Actual.Date"));
        query.Select(Def("Actual.Value"));
        query.Select(Def("Actual.Member"));
        return query;
    }

    /// <summary>
    /// Ann logs 2.0 on Jan 1 at 10:00, 5.0 on Jan 3 and 7.0 on Jan 4 at 09:00, a total of 14.0; Bob
    /// logs 3.0 on Jan 1 at 11:00.
    /// </summary>
    private (Oid, Oid) CreateActuals()
    {
        var ann = Create("Member", ("Name", "Ann"));
        var bob = Create("Member", ("Name", "Bob"));
        Create("Actual", ("Date", Jan(1, 10)), ("Value", 2.0), ("Member", ann));
        Create("Actual", ("Date", Jan(1, 11)), ("Value", 3.0), ("Member", bob));
        Create("Actual", ("Date", Jan(3)), ("Value", 5.0), ("Member", ann));
        Create("Actual", ("Date", Jan(4, 9)), ("Value", 7.0), ("Member", ann));
        return (ann, bob);
    }

    private static object[][] Rows(DataTable table) => table.Rows.Cast<DataRow>().Select(r => r.ItemArray).ToArray();

    [Fact]
    public void TimeDimensionTilesTheRangeIntoSlices()
    {
        // The first week runs from Jan 1 to Jan 8, and the second is cut off at the range end of
        // Jan 10; Display shows the last day inside each slice, the day before its End.
        var weeks = CreateTimeDimension("Weeks", Jan(1), Jan(10), TimeInterval.Week, 1, false, false);
        Assert.Equal(new[] { "Number", "Begin", "End", "Display" }, weeks.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        Assert.Equal(new[]
        {
            new object[] { 0, Jan(1), Jan(8), Jan(7).ToString("d") },
            new object[] { 1, Jan(8), Jan(10), Jan(9).ToString("d") }
        }, Rows(weeks));
    }

    [Fact]
    public void TimeDimensionRules()
    {
        // includeStart adds one whole interval ending on the start date.
        var withStart = CreateTimeDimension("W", Jan(10), Jan(17), TimeInterval.Week, 1, false, true);
        Assert.Equal(Jan(4), withStart.Rows[0]["Begin"]);
        Assert.Equal(Jan(11), withStart.Rows[0]["End"]);
        // Day slices ending on a weekend stretch to Monday (Jan 6 2024 is a Saturday).
        var days = CreateTimeDimension("D", Jan(5), Jan(9), TimeInterval.Day, 1, true, false);
        // The Friday slice from Jan 5 ends on Monday Jan 8 instead of Jan 6, so only two slices
        // fit before Jan 9.
        Assert.Equal(new object[] { Jan(8), Jan(9) }, days.Rows.Cast<DataRow>().Select(r => r["End"]));
        // Month steps count from the start, so the end of month does not drift.
        var months = CreateTimeDimension("M", TimeInterval.Month, Jan(31), 2, false);
        // Counting each end from Jan 31 gives Feb 29 and then Mar 31, whereas stepping on from Feb
        // 29 would have given Mar 29.
        Assert.Equal(new object[] { new DateTime(2024, 2, 29), new DateTime(2024, 3, 31) }, months.Rows.Cast<DataRow>().Select(r => r["End"]));
        // By periods, a weekend end drops its slice and its number.
        var periods = CreateTimeDimension("P", TimeInterval.Day, Jan(4), 4, true);
        // Only numbers 0 and 3 survive, and the surviving slice begins Jan 5, so dropped slices
        // leave gaps in Number instead of causing renumbering.
        Assert.Equal(new object[] { 0, 3 }, periods.Rows.Cast<DataRow>().Select(r => r["Number"]));
        Assert.Equal(Jan(5), periods.Rows[1]["Begin"]);
        // A step count of zero yields no slices.
        Assert.Empty(CreateTimeDimension("none", Jan(1), Jan(9), TimeInterval.Day, 0, false, false).Rows);
        // DateIncrement rejects an interval value that is not one of the cases it handles.
        Assert.Throws<ArgumentOutOfRangeException>(() => DateIncrement((TimeInterval)7, Jan(1), 1));
        Assert.Equal(TimeInterval.Week, FromDurationUnit(Duration.Unit.Weeks));
    }

    [Fact]
    public void TimelineSlicesAreHalfOpen()
    {
        var days = CreateTimeDimension("D", Jan(1), Jan(5), TimeInterval.Day, 1, false, false);
        Assert.Equal(0, FindTimelineIndexByDate(days, Jan(1)));
        Assert.Equal(1, FindTimelineIndexByDate(days, Jan(2)));
        // Slices are half-open: Jan 4 at 23:00 still falls in slice 3, while Jan 5, which equals
        // the last End, falls in no slice; dates before the range and null both give null.
        Assert.Equal(3, FindTimelineIndexByDate(days, Jan(4, 23)));
        Assert.Null(FindTimelineIndexByDate(days, Jan(5)));
        Assert.Null(FindTimelineIndexByDate(days, new DateTime(2023, 12, 31)));
        Assert.Null(FindTimelineIndexByDate(days, null));
    }

    [Fact]
    public void PointEventsAreSummedPerSliceAndGroupUpToTheCutoff()
    {
        var (ann, bob) = CreateActuals();
        var days = CreateTimeDimension("D", Jan(1), Jan(5), TimeInterval.Day, 1, false, false);
        // With daily slices from Jan 1 to Jan 5 and a cutoff at Jan 3 12:00, Ann's 7.0 on Jan 4 is
        // left out; empty slices come back as DBNull rather than 0.
        var sums = SumGroupedByTime("Actuals", days, Retrieve(Actuals()), Def("Actual.Date"), null,
            new[] { Def("Actual.Value") }, new[] { Def("Actual.Member") }, Jan(3, 12), true);

        Assert.Equal(new[] { "Display", "Actual_Member", "Actual_Value" }, sums.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        // Column 1 holds the member's oid token and column 2 the sum; GroupBy keeps rows in table
        // order, so each array follows slice order.
        var byMember = Rows(sums).GroupBy(r => (string)r[1]).ToDictionary(g => g.Key, g => g.Select(r => r[2]).ToArray());
        Assert.Equal(new object[] { 2.0, DBNull.Value, 5.0, DBNull.Value }, byMember[ann.Token]);
        Assert.Equal(new object[] { 3.0, DBNull.Value, DBNull.Value, DBNull.Value }, byMember[bob.Token]);
    }

    [Fact]
    public void SpanEventsCountUntilTheSliceOfTheirEnd()
    {
        Create("Timebox", ("BeginDate", Jan(1)), ("EndDate", Jan(3, 12)), ("Capacity", 10.0));
        Create("Timebox", ("BeginDate", Jan(2)), ("Capacity", 1.0));
        Create("Timebox", ("BeginDate", Jan(9)), ("Capacity", 99.0));
        var query = new Query2(_meta.GetAssetType("Timebox"));
        query.Select(Def("Timebox.BeginDate"));
        query.Select(Def("Timebox.EndDate"));
        query.Select(Def("Timebox.Capacity"));
        var days = CreateTimeDimension("D", Jan(1), Jan(5), TimeInterval.Day, 1, false, false);

        // The 10.0 span ending at Jan 3 12:00 counts on Jan 1 and Jan 2 but not in the slice
        // holding its end; the open-ended 1.0 span counts from Jan 2 on; the 99.0 span starts
        // after the range and never appears.
        var sums = SumGroupedByTime("Capacity", days, Retrieve(query), Def("Timebox.BeginDate"), Def("Timebox.EndDate"),
            new[] { Def("Timebox.Capacity") }, Jan(31));
        Assert.Equal(new object[] { 10.0, 11.0, 1.0, 1.0 }, Rows(sums).Select(r => r[1]));
    }

    [Fact]
    public void SumsGroupedByAttributes()
    {
        var (ann, bob) = CreateActuals();
        var sums = SumGroupedByAttrs("ByMember", Retrieve(Actuals()), new[] { Def("Actual.Value") }, new[] { Def("Actual.Member") });
        // Ann's three actuals add up to 2 + 5 + 7 = 14.
        var byMember = Rows(sums).ToDictionary(r => (string)r[0], r => r[1]);
        Assert.Equal(14.0, byMember[ann.ToString()]);
        Assert.Equal(3.0, byMember[bob.ToString()]);
    }

    [Fact]
    public void IdealLineRunsBetweenZeroAndTheMaximum()
    {
        var table = new DataTable();
        table.Columns.Add("Todo", typeof(double));
        foreach (var value in new object[] { 80.0, 100.0, DBNull.Value, 40.0, 20.0 })
            table.Rows.Add(value);
        // The DBNull cell is skipped when finding the maximum.
        Assert.Equal(100.0, GetTableMax(table, "Todo"));

        // Over five rows the falling line drops from the maximum, 100, to 0 in steps of 25; the
        // rising line with finalAsMax climbs from 0 to the last value, 20, in steps of 5.
        AddIdealColumn(table, "Todo", "Ideal");
        Assert.Equal(new object[] { 100.0, 75.0, 50.0, 25.0, 0.0 }, table.Rows.Cast<DataRow>().Select(r => r["Ideal"]));
        AddIdealColumn(table, "Todo", "Rising", rising: true, finalAsMax: true);
        Assert.Equal(new object[] { 0.0, 5.0, 10.0, 15.0, 20.0 }, table.Rows.Cast<DataRow>().Select(r => r["Rising"]));

        var tooShort = new DataTable();
        tooShort.Columns.Add("Todo", typeof(double));
        tooShort.Rows.Add(5.0);
        tooShort.Rows.Add(1.0);
        AddIdealColumn(tooShort, "Todo", "Ideal");
        // A two-row table counts as too short, so every ideal cell is NaN.
        Assert.All(tooShort.Rows.Cast<DataRow>(), r => Assert.Equal(double.NaN, r["Ideal"]));
    }

    [Fact]
    public void RetrievedAssetsBecomeATableWithTheirIdentity()
    {
        var (ann, _) = CreateActuals();
        var table = RetrieveDataTable("Actuals", Actuals(), _services);
        // Columns are named after the selected attributes with the dot replaced by an underscore,
        // then Depth, _ID and _Parent follow; a relation column holds the related asset's integer
        // key, and top-level rows have Depth 1 and _Parent -1.
        Assert.Equal(new[] { "Actual_Date", "Actual_Value", "Actual_Member", "Depth", "_ID", "_Parent" },
            table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        Assert.Equal(typeof(int), table.Columns["Actual_Member"].DataType);
        var first = table.Select("Actual_Value = 2")[0];
        Assert.Equal((int)ann.Key, first["Actual_Member"]);
        Assert.Equal(1, first["Depth"]);
        Assert.Equal(-1, first["_Parent"]);

        var grouped = Actuals();
        // After GetGroupQuery is called on the query, RetrieveDataTable refuses it with a
        // V1Exception.
        grouped.GetGroupQuery(Def("Actual.Member"));
        Assert.Throws<V1Exception>(() => RetrieveDataTable("Grouped", grouped, _services));
    }

    [Fact]
    public void TimeBoundsFilterTheQuery()
    {
        CreateActuals();
        var days = CreateTimeDimension("D", Jan(2), Jan(4), TimeInterval.Day, 1, false, false);
        var query = Actuals();
        // Point events must fall within Jan 2 up to Jan 4: the Jan 1 events and Jan 4 at 09:00 are
        // excluded, which leaves only the Jan 3 actual.
        FilterToTimeBounds(query, days, Def("Actual.Date"));
        Assert.Equal(new object[] { Jan(3) }, Retrieve(query).Cast<Asset>().Select(a => a.GetAttributeValue(Def("Actual.Date"))));

        Create("Timebox", ("BeginDate", Jan(1)), ("EndDate", Jan(3)));
        Create("Timebox", ("BeginDate", Jan(1)), ("EndDate", Jan(1, 12)));
        Create("Timebox", ("BeginDate", Jan(3)));
        Create("Timebox", ("BeginDate", Jan(5)));
        var spans = new Query2(_meta.GetAssetType("Timebox"));
        spans.Select(Def("Timebox.BeginDate"));
        // Spans are kept when they overlap the range: Jan 1 to Jan 3, and open-ended from Jan 3;
        // the span ending Jan 1 at 12:00 is over before Jan 2, and the one beginning Jan 5 starts
        // after the range.
        FilterToTimeBounds(spans, days, Def("Timebox.BeginDate"), Def("Timebox.EndDate"));
        Assert.Equal(new object[] { Jan(1), Jan(3) }, Retrieve(spans).Cast<Asset>().Select(a => a.GetAttributeValue(Def("Timebox.BeginDate"))));
    }
}
