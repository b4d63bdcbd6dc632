/*
 * Builds System.Data tables from asset query results for cube-style reports. A time dimension
 * splits a date range into back-to-back Begin/End rows. FilterToTimeBounds narrows a query to that
 * span, and SumGroupedByTime spreads each asset's numeric attributes over the rows it overlaps,
 * once per combination of group values, using FindTimelineIndexByDate's binary search to find
 * rows. RetrieveDataTable flattens a query's chain of selections and an asset tree into rows with
 * depth, id and parent columns. SumGroupedByAttrs totals without a time axis, and AddIdealColumn
 * draws a straight line to or from a column's maximum.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElviRa.Utility.Extensions;

namespace ElviRa
{
    public static class CubeQuery
    {
        /// <summary>
        /// Per-group accumulator for SumGroupedByTime: one cell per time row and summed attribute,
        /// keyed in a dictionary by GetKey.
        /// </summary>
        private class GroupedEntryWithTime
        {
            public string[] Groups { get; set; }
            /// <summary>
            /// Indexed as [time row, sum attribute]; SumGroupedByTime sizes the first dimension to
            /// lastShown, not to the full timeline.
            /// </summary>
            public DB.Real[,] Data { get; set; }

            public GroupedEntryWithTime(string[] groups, int intervals, int sums)
            {
                Groups = groups;
                Data = new DB.Real[intervals, sums];
            }

            /// <summary>
            /// Joins the group values with "|", so details with equal values in every group column
            /// share one accumulator.
            /// </summary>
            public string GetKey()
            {
                return string.Join("|", Groups);
            }

            /// <summary>
            /// A cell that still reports IsNull takes the value as it is; after that, values are
            /// added as doubles.
            /// </summary>
            public void Add(int time, int sum, DB.Real value)
            {
                DB.Real work = Data[time, sum];
                Data[time, sum] = (work.IsNull) ? value : (work.ToDouble() + value.ToDouble());
            }
        }

        /// <summary>
        /// Same as GroupedEntryWithTime without the time axis; used by SumGroupedByAttrs for one
        /// total per group.
        /// </summary>
        private class GroupedEntry
        {
            public string[] Groups { get; set; }
            public DB.Real[] Data { get; set; }

            public GroupedEntry(string[] groups, int sums)
            {
                Groups = groups;
                Data = new DB.Real[sums];
            }

            public string GetKey()
            {
                return string.Join("|", Groups);
            }

            public void Add(int sum, DB.Real value)
            {
                DB.Real work = Data[sum];
                Data[sum] = (work.IsNull) ? value : (work.ToDouble() + value.ToDouble());
            }
        }

        public enum TimeInterval
        {
            Day,
            Week,
            Month
        }

        /// <summary>
        /// Days, Weeks and Months map to their intervals; any other unit falls back to Day.
        /// </summary>
        public static TimeInterval FromDurationUnit(Duration.Unit unit)
        {
            switch (unit)
            {
                case Duration.Unit.Days:
                    return TimeInterval.Day;
                case Duration.Unit.Months:
                    return TimeInterval.Month;
                case Duration.Unit.Weeks:
                    return TimeInterval.Week;
                default:
                    return TimeInterval.Day;
            }
        }

        /// <summary>
        /// Cuts startDate..endDate into consecutive periods of multiplier intervals. Each row's End
        /// is the next row's Begin, and the last period is cut short at endDate. The table keeps
        /// its columns but has no rows when multiplier &lt; 1 or startDate &gt;= endDate.
        /// </summary>
        public static DataTable CreateTimeDimension(string title, DateTime startDate, DateTime endDate, TimeInterval interval, int multiplier, bool skipWeekends, bool includeStart)
        {
            // Weekend skipping is honoured only for single-day steps; for wider periods it is
            // turned off.
            if (interval != TimeInterval.Day || multiplier != 1) skipWeekends = false;

            var table = new DataTable(title);
            table.Columns.Add("Number", typeof(Int32));
            table.Columns.Add("Begin", typeof(DateTime));
            table.Columns.Add("End", typeof(DateTime));
            table.Columns.Add("Display", typeof(string));

            if (multiplier < 1) return table;

            // With includeStart, the first period ends one day after startDate: for a one-week
            // step it begins 6 days before startDate and ends 1 day after it.
            var currentDate = includeStart ? (DateIncrement(interval, startDate, -multiplier).AddDays(1)) : startDate;
            var index = 0;
            while (currentDate < endDate)
            {
                var nextDate = DateIncrement(interval, currentDate, multiplier);
                // Clamps the final period so no End goes past endDate.
                if (nextDate >= endDate) nextDate = endDate;
                // Moves a Saturday or Sunday End forward to Monday, so weekend days fold into the
                // period that ends on Monday. This can take the last End past endDate, which also
                // ends the loop.
                while (skipWeekends && (nextDate.DayOfWeek == DayOfWeek.Sunday || nextDate.DayOfWeek == DayOfWeek.Saturday))
                {
                    nextDate = DateIncrement(TimeInterval.Day, nextDate, 1);
                }
                // Display text comes from the period's End, not its Begin.
                var slice = new DB.DateTime(nextDate).ToString(-1);
                table.Rows.Add(index, currentDate, nextDate, slice);
                currentDate = nextDate;
                index++;
            }

            return table;
        }

        /// <summary>
        /// Count-based form with a multiplier of 1.
        /// </summary>
        public static DataTable CreateTimeDimension(string title, TimeInterval interval, DateTime start, int periods, bool skipWeekends, bool includeStart = false)
        {
            return CreateTimeDimension(title, interval, start, periods, 1, skipWeekends, includeStart);
        }

        /// <summary>
        /// Builds a fixed number of periods from start instead of up to an end date. Number holds
        /// the loop index, so periods skipped for weekends leave gaps in the numbering, and fewer
        /// than periods rows can come back.
        /// </summary>
        public static DataTable CreateTimeDimension(string title, TimeInterval interval, DateTime start, int periods, int multiplier, bool skipWeekends, bool includeStart)
        {
            if (interval != TimeInterval.Day || multiplier != 1) skipWeekends = false;

            var table = new DataTable(title);
            table.Columns.Add("Number", typeof(Int32));
            table.Columns.Add("Begin", typeof(DateTime));
            table.Columns.Add("End", typeof(DateTime));
            table.Columns.Add("Display", typeof(string));

            // Returns the empty, already-shaped table when there is nothing to generate.
            if (multiplier < 1 || periods < 1) return table;

            // Adds one period in front so the requested count still follows the extra lead-in
            // period, and moves start back as in the range-based overload.
            if (includeStart)
            {
                periods++;
                start = DateIncrement(interval, start, -multiplier).AddDays(1);
            }
            var currentDate = start;
            for (var index = 0; index < periods; index++)
            {
                // Each End is measured from the fixed start rather than chained from the previous
                // End, so month steps do not drift. Starting on the 31st, chained AddMonths would
                // stay on the 30th after a 30-day month, while start.AddMonths(n) gets back to the
                // 31st.
                var nextDate = DateIncrement(interval, start, multiplier * (index + 1));
                // A weekend End drops that row without moving currentDate, so the next weekday
                // row's Begin reaches back over the weekend.
                if (skipWeekends && (nextDate.DayOfWeek == DayOfWeek.Sunday || nextDate.DayOfWeek == DayOfWeek.Saturday)) continue;
                var slice = new DB.DateTime(nextDate).ToString(-1);
                table.Rows.Add(index, currentDate, nextDate, slice);
                currentDate = nextDate;
            }
            return table;
        }

        /// <summary>
        /// Negative periods step backwards; weeks are seven days, and months follow
        /// DateTime.AddMonths, which clamps to the last day of a shorter month.
        /// </summary>
        public static DateTime DateIncrement(TimeInterval interval, DateTime start, int periods)
        {
            switch (interval)
            {
                case TimeInterval.Day:
                    return start.AddDays(periods);
                case TimeInterval.Week:
                    return start.AddDays(periods * 7);
                case TimeInterval.Month:
                    return start.AddMonths(periods);
                default:
                    throw new ArgumentOutOfRangeException("interval", interval, "Unsupported TimeInterval value");
            }
        }

        /// <summary>
        /// Column names are attribute tokens with dots turned into underscores, for example "X.Y"
        /// becomes "X_Y".
        /// </summary>
        public static string DataTableColumnName(this IAttributeDefinition def)
        {
            return def.Token.Replace(".", "_");
        }

        /// <summary>
        /// Writes one row for each value of the multi-valued attribute, repeating the other
        /// selected values on every row. The attribute's column holds the value's Oid key as an
        /// int.
        /// </summary>
        private static void AddMultipleAssetsToTable(DataTable table, AttributeSelection sel, Asset a, int depth, IAttributeDefinition multivalue, Oid parent)
        {
            var macroColumns = 3;
            var slice = new object[sel.Count + macroColumns];
            var multi = a.GetAttribute(multivalue);
            // An asset with no values for the attribute still gets one row, with DB.Null in that
            // column, so it is not dropped from the table.
            if (multi.Values.Count == 0)
            {
                for (var i = 0; i < sel.Count; i++)
                {
                    // The multi-valued column is found by reference identity of the definition,
                    // which is the same object RetrieveDataTable picked from this selection.
                    slice[i] = ReferenceEquals(sel[i], multivalue) ? DB.Null : GetDataValueFromAttribute(a.GetAttribute((sel[i])));
                }
                AppendIdentity(a.Oid, depth, parent, sel.Count, slice);
                table.Rows.Add(slice);
                return;
            }
            foreach (Oid item in multi.Values)
            {
                for (var i = 0; i < sel.Count; i++)
                {
                    slice[i] = ReferenceEquals(sel[i], multivalue) ? (int)item.Key : GetDataValueFromAttribute(a.GetAttribute((sel[i])));
                }
                AppendIdentity(a.Oid, depth, parent, sel.Count, slice);
                table.Rows.Add(slice);
            }
        }

        /// <summary>
        /// Fills the three trailing columns (Depth, _ID, _Parent) that follow the selected
        /// attributes; a null parent is written as -1.
        /// </summary>
        private static void AppendIdentity(Oid me, int depth, Oid parent, int offset, object[] values)
        {
            values[offset] = depth;
            values[offset + 1] = (int) me.Key;
            values[offset + 2] = parent.IsNull ? (-1) : (int) parent.Key;
        }

        /// <summary>
        /// One row per asset: selected attribute values in selection order, then the identity
        /// columns.
        /// </summary>
        private static void AddSingleAssetToTable(DataTable table, AttributeSelection sel, Asset a, int depth, Oid parent)
        {
            var macroColumns = 3;
            var slice = new object[sel.Count + macroColumns];
            for (var i = 0; i < sel.Count; i++)
                slice[i] = GetDataValueFromAttribute(a.GetAttribute(sel[i]));
            AppendIdentity(a.Oid, depth, parent, sel.Count, slice);
            table.Rows.Add(slice);
        }

        /// <summary>
        /// Depth-first walk: each asset's row is written before its children's rows, the children
        /// get depth + 1, and their _Parent is this asset's key.
        /// </summary>
        private static void TreeAssetListToDataTable(DataTable table, AttributeSelection sel, AssetList list, int depth, IAttributeDefinition multivaluedef, Oid parent)
        {
            for (var i = 0; i < list.Count; i++)
            {
                var item = list[i];
                if (multivaluedef == null)
                    AddSingleAssetToTable(table, sel, item, depth, parent);
                else
                    AddMultipleAssetsToTable(table, sel, item, depth, multivaluedef, parent);
                if (item.Children != null && item.Children.Count > 0)
                    TreeAssetListToDataTable(table, sel, item.Children, depth + 1, multivaluedef, item.Oid);
            }
        }

        /// <summary>
        /// Maps attribute types to DataColumn types; relations, states and opaque values become
        /// int, and relations are stored as their Oid key.
        /// </summary>
        private static Type GetDataColumnTypeFrom(IAttributeDefinition attribdef)
        {
            switch (attribdef.AttributeType)
            {
                case AttributeType.Relation: return typeof (int);
                case AttributeType.Date: return typeof (DateTime);
                case AttributeType.Numeric: return typeof (double);
                case AttributeType.Text:
                case AttributeType.LocalizerTag: return typeof (string);
                case AttributeType.Boolean: return typeof(bool);
                case AttributeType.State: return typeof (int);
                case AttributeType.LongInt: return typeof(long);
                case AttributeType.Opaque: return typeof(int);
                // Any other attribute type throws here, before RetrieveDataTable adds any rows.
                default:
                    throw new DataException(string.Format("Cannot retrieve attribute type '{0}' in DataTable: {1}",
                                                          attribdef.AttributeType, attribdef.Token));
            }
        }

        /// <summary>
        /// A missing attribute becomes a null cell; a relation is reduced to its Oid key so it fits
        /// the int column.
        /// </summary>
        private static object GetDataValueFromAttribute(IAttribute attrib)
        {
            if (attrib == null) return null;
            var value = attrib.Value;
            if (attrib.Definition.AttributeType == AttributeType.Relation) value = ((Oid) value).Key;
            return value;
        }

        /// <summary>
        /// Runs the query through the services and then builds the table from the returned assets.
        /// </summary>
        public static DataTable RetrieveDataTable(string Title, IQuery2 q, Services svc)
        {
            // Queries with group sub-queries are rejected before the query is run.
            if (q.GroupQueries.Any())
                throw new V1Exception("Multi-Level Query not supported.");

            var assets = svc.Retrieve(q).Assets;
            return RetrieveDataTable(Title, q, assets);
        }

        /// <summary>
        /// The columns are the flattened selection of q, in order, plus Depth, _ID and _Parent.
        /// Rows come from the asset tree, with top-level assets at depth 1.
        /// </summary>
        public static DataTable RetrieveDataTable(string Title, IQuery2 q, AssetList assets)
        {
            if (q.GroupQueries.Any())
                throw new V1Exception("Multi-Level Query not supported.");

            var table = new DataTable(Title);
            IAttributeDefinition multivaluedef = null;
            var sel = FlatAttributeSelection(q);
            for (var i = 0; i < sel.Count; i++)
            {
                var attribdef = sel[i];
                // When several selected attributes are multi-valued, only the last one is expanded
                // into multiple rows.
                if (attribdef.IsMultivalue)
                    multivaluedef = attribdef;
                var columnname = DataTableColumnName(attribdef);
                var type = GetDataColumnTypeFrom(attribdef);
                table.Columns.Add(columnname, type);
            }
            table.Columns.Add("Depth", typeof (int));
            table.Columns.Add("_ID", typeof(int));
            table.Columns.Add("_Parent", typeof(int));

            // Oid.Null as the starting parent gives top-level rows a _Parent of -1.
            TreeAssetListToDataTable(table, sel, assets, 1, multivaluedef, Oid.Null);
            // Marks every added row as unchanged, so the table starts without pending row changes.
            table.AcceptChanges();

            return table;
        }

        /// <summary>
        /// Concatenates the selections of q and of each query in its SubQuery chain, outermost
        /// first, matching the column order of RetrieveDataTable.
        /// </summary>
        private static AttributeSelection FlatAttributeSelection(IQuery2 q)
        {
            var all = new AttributeSelection();
            for (var query = q; query != null; query = query.SubQuery)
                all.Add(query.Selection);
            return all;
        }

        /// <summary>
        /// Adds two terms on one date attribute, comparing it with the latest End and the earliest
        /// Begin of the timeline. An empty timeline adds nothing, which also keeps MinDate and
        /// MaxDate away from an empty sequence.
        /// </summary>
        public static void FilterToTimeBounds(IQuery2 query, DataTable timeDimension, IAttributeDefinition dateDef)
        {
            if(timeDimension.Rows.Count == 0)
                return;

            query.Filter2.AddOperatorTerm(OpType.GreaterThanOrEqual, false, dateDef, MaxDate(timeDimension));
            query.Filter2.AddOperatorTerm(OpType.GreaterThanOrEqual, true, dateDef, MinDate(timeDimension));
        }

        /// <summary>
        /// For spans: begin compared with the latest End, plus an Or group over the end date with a
        /// DB.Null term and a term against the earliest Begin.
        /// </summary>
        public static void FilterToTimeBounds(IQuery2 query, DataTable timeDimension, IAttributeDefinition beginDateDef, IAttributeDefinition endDateDef)
        {
            if(timeDimension.Rows.Count == 0)
                return;

            query.Filter2.AddOperatorTerm(OpType.LessThanOrEqual, true, beginDateDef, MaxDate(timeDimension));
            var nested = query.Filter2.Or();
            nested.AddOperatorTerm(OpType.NotEqual, false, endDateDef, DB.Null);
            nested.AddOperatorTerm(OpType.GreaterThanOrEqual, true, endDateDef, MinDate(timeDimension));
        }

        /// <summary>
        /// Min over an empty row set throws, so callers check the row count first.
        /// </summary>
        private static DateTime MinDate(DataTable timeDimension)
        {
            var col = timeDimension.Columns["Begin"];
            return timeDimension.Rows.Cast<DataRow>().Select(row => (DateTime)row[col]).Min();
        }

        private static DateTime MaxDate(DataTable timeDimension)
        {
            var col = timeDimension.Columns["End"];
            return timeDimension.Rows.Cast<DataRow>().Select(row => (DateTime)row[col]).Max();
        }

        /// <summary>
        /// Span form: each detail adds its values to every row from its begin row up to, but not
        /// including, its end row.
        /// </summary>
        public static DataTable SumGroupedByTime(string title, DataTable timeDimension, AssetList details, IAttributeDefinition beginDateDef, IAttributeDefinition endDateDef, IAttributeDefinition[] sumDefs, DateTime futureCutoff)
        {
            return SumGroupedByTime(title, timeDimension, details, beginDateDef, endDateDef, sumDefs, null, futureCutoff, false);
        }

        /// <summary>
        /// Point form: each detail counts only in the row holding its date.
        /// </summary>
        public static DataTable SumGroupedByTime(string title, DataTable timeDimension, AssetList details, IAttributeDefinition dateDef, IAttributeDefinition[] sumDefs, DateTime futureCutoff)
        {
            return SumGroupedByTime(title, timeDimension, details, dateDef, null, sumDefs, null, futureCutoff, true);
        }

        /// <summary>
        /// Returns one row per time row and group, in the order the groups were first seen. Rows at
        /// or after the first interval starting past futureCutoff get DBNull sums. Multi-valued
        /// group attributes are dropped, and with no details in range the table has columns but no
        /// rows.
        /// </summary>
        public static DataTable SumGroupedByTime(string title, DataTable timeDimension, AssetList details, IAttributeDefinition beginDateDef, IAttributeDefinition endDateDef, IAttributeDefinition[] sumDefs, IEnumerable<IAttributeDefinition> groupDefs, DateTime futureCutoff, bool pointEvents)
        {
            var rows = timeDimension.Rows;
            var totalIntervals = rows.Count;
            var totalSums = sumDefs.Length;
            var validGroupDefs = (groupDefs ?? Enumerable.Empty<IAttributeDefinition>()).Where(x => !x.IsMultivalue).ToArray();
            var totalGroups = validGroupDefs.Length;
            var beginDate = timeDimension.Columns.IndexOf("Begin");
            var displayText = timeDimension.Columns.IndexOf("Display");
            // Stays at the full count unless some interval begins after futureCutoff.
            var lastShown = totalIntervals;

            for (var index = 0; index < totalIntervals; index++)
            {
                var row = rows[index];
                var windowBegin = (DateTime) row[beginDate];
                // With 5 intervals where row 3 is the first whose Begin is after the cutoff,
                // lastShown is 3: rows 0-2 get sums, rows 3-4 get DBNull.
                if (futureCutoff < windowBegin)
                {
                    lastShown = index;
                    break;
                }
            }

            var accumulatedResults = new Dictionary<string, GroupedEntryWithTime>();

            // Accumulation is skipped when the timeline is empty or its very first interval
            // already starts after the cutoff.
            if (timeDimension.Rows.Count > 0 && lastShown > 0)
            {
                details.ForEach(detail =>
                                    {
                                        var detailBegin = (DateTime) detail.GetAttributeValue(beginDateDef);
                                        var detailEnd = detail.GetAttributeValueOrDefault<DateTime?>(endDateDef);

                                        var timeRangeStart = (DateTime) timeDimension.Rows[0]["Begin"];
                                        var timeRangeEnd = (DateTime)timeDimension.Rows[timeDimension.Rows.Count - 1]["End"];

                                        // Details that begin after the timeline ends, or end
                                        // before it starts, do not create a group; a detail
                                        // without an end date is kept.
                                        if (detailBegin > timeRangeEnd) return;
                                        if ((detailEnd != null) && detailEnd < timeRangeStart) return;
                                        var groups = new string[totalGroups];
                                        for (var index = 0; index < totalGroups; index++)
                                        {
                                            object value;
                                            var found = detail.TryGetAttributeValue(validGroupDefs[index], out value);
                                            if (found)
                                            {
                                                // Relations are grouped by their momentless token;
                                                // other values by ToString, and a missing value by
                                                // the empty string.
                                                if (validGroupDefs[index].AttributeType == AttributeType.Relation)
                                                    groups[index] = ((Oid)value).Momentless.Token;
                                                else
                                                    groups[index] = value.ToString();
                                            }
                                            else
                                                groups[index] = "";
                                        }
                                        // The accumulator array only has lastShown time rows, so
                                        // endIndexLimit is held to lastShown below.
                                        var entry = new GroupedEntryWithTime(groups, lastShown, totalSums);
                                        // The new entry is only stored when its key is new;
                                        // otherwise the existing accumulator for that key receives
                                        // the sums.
                                        var key = entry.GetKey();
                                        GroupedEntryWithTime offset;
                                        if (!accumulatedResults.TryGetValue(key, out offset))
                                        {
                                            accumulatedResults.Add(key, entry);
                                            offset = entry;
                                        }
                                        // A begin before the first interval maps to row 0, so a
                                        // span that started earlier still counts from the start of
                                        // the timeline.
                                        var beginIndex = FindTimelineIndexByDate(timeDimension, detailBegin) ?? 0;
                                        // The end row itself is excluded: a span beginning in row
                                        // 1 and ending in row 4 adds to rows 1, 2 and 3. An end
                                        // that is missing, outside the timeline, or exactly on its
                                        // last End falls back to lastShown. A detail whose begin
                                        // row is at or past lastShown adds nothing but still
                                        // leaves its group row.
                                        var endIndexLimit = Math.Min(lastShown, pointEvents ? (beginIndex + 1) : FindTimelineIndexByDate(timeDimension, detailEnd) ?? lastShown);
                                        for (var time = beginIndex; time < endIndexLimit; time++)
                                        {
                                            for (var index = 0; index < totalSums; index++)
                                            {
                                                object work;
                                                detail.TryGetAttributeValue(sumDefs[index], out work);
                                                var sumValue = new DB.Real(work);
                                                // Null and NaN values are skipped, so they leave a
                                                // cell null instead of making it NaN.
                                                if (sumValue.IsNull) continue;
                                                var number = sumValue.ToDouble();
                                                if (double.IsNaN(number)) continue;
                                                offset.Add(time, index, number);
                                            }
                                        }
                                    });
            }

            // The Display column keeps the time dimension's Display type; group columns are
            // strings and sum columns are doubles.
            var sumsTable = new DataTable(title);
            sumsTable.Columns.Add("Display", timeDimension.Columns[displayText].DataType);
            foreach (var def in validGroupDefs)
                sumsTable.Columns.Add(def.DataTableColumnName(), typeof(string));
            foreach (var def in sumDefs)
                sumsTable.Columns.Add(def.DataTableColumnName(), typeof(double));

            var final = sumsTable.Rows;
            var row2 = new object[sumsTable.Columns.Count];

            // Writes one row per interval for each group, so the table has intervals × groups
            // rows; the row2 buffer is refilled before each Add.
            for (var index = 0; index < totalIntervals; index++)
            {
                var row = rows[index];
                row2[0] = row[displayText];
                foreach (var entry in accumulatedResults)
                {
                    var groups = entry.Value.Groups;
                    var data = entry.Value.Data;
                    for (var col = 0; col < totalGroups; col++)
                        row2[col + 1] = groups[col];
                    for (var col = 0; col < totalSums; col++)
                        row2[1 + totalGroups + col] = (index < lastShown) ? data[index, col].Value : DBNull.Value;
                    final.Add(row2);
                }
            }

            return sumsTable;
        }

        /// <summary>
        /// Totals each sum attribute per combination of group values, with one output row per
        /// distinct combination in the order first seen. All group values, relations included, are
        /// keyed by ToString, and a missing one by the empty string.
        /// </summary>
        public static DataTable SumGroupedByAttrs(string title, AssetList details, IAttributeDefinition[] sumDefs, IAttributeDefinition[] groupDefs)
        {
            var totalSums = sumDefs.Length;
            var validGroupDefs = groupDefs.Where(x => !x.IsMultivalue).ToArray();
            var totalGroups = validGroupDefs.Length;

            var accumulatedResults = new Dictionary<string, GroupedEntry>();

            details.ForEach(detail =>
                {
                    var groups = new string[totalGroups];
                    for (var index = 0; index < totalGroups; index++)
                    {
                        object value;
                        bool found = detail.TryGetAttributeValue(validGroupDefs[index], out value);
                        if (found)
                            groups[index] = value.ToString();
                        else
                            groups[index] = "";
                    }
                    var entry = new GroupedEntry(groups, totalSums);
                    var key = entry.GetKey();
                    // Only the first detail of a group stores its entry; later details add to the
                    // stored one through accumulatedResults[key].
                    if (!accumulatedResults.ContainsKey(key))
                        accumulatedResults.Add(key, entry);
                    for (var index = 0; index < totalSums; index++)
                    {
                        object work;
                        bool found = detail.TryGetAttributeValue(sumDefs[index], out work);
                        // Sum attributes a detail does not have are not added, so a group where
                        // none of its details has a value keeps a null cell.
                        if (found)
                        {
                            var sumValue = new DB.Real(work);
                            accumulatedResults[key].Add(index, sumValue);
                        }
                    }
                });

            var sumsTable = new DataTable(title);

            foreach (var def in validGroupDefs)
                sumsTable.Columns.Add(def.DataTableColumnName(), typeof(string));
            foreach (var def in sumDefs)
                sumsTable.Columns.Add(def.DataTableColumnName(), typeof(double));

            var final = sumsTable.Rows;
            var row3 = new object[sumsTable.Columns.Count];

            foreach (var entry in accumulatedResults)
            {
                var groups = entry.Value.Groups;
                var data = entry.Value.Data;
                for (var col = 0; col < totalGroups; col++)
                    row3[col] = groups[col];
                for (var col = 0; col < totalSums; col++)
                    row3[totalGroups + col] = data[col].Value;
                final.Add(row3);
            }

            return sumsTable;
        }

        /// <summary>
        /// Adds a straight-line column across the table: falling from the maximum to 0, or rising
        /// from 0 to it. finalAsMax uses the last positive value in the column instead of the
        /// largest; other values count as 0 and are ignored.
        /// </summary>
        public static void AddIdealColumn(DataTable table, string maxColumnName, string newColumnName, bool rising = false, bool finalAsMax = false)
        {
            var lastIndex = table.Rows.Count - 1;
            
            double? columnMax = null;
            if (finalAsMax)
            {
                foreach (DataRow row in table.Rows)
                {
                    double value;
                    double.TryParse(row[maxColumnName].ToString(), out value);
                    if (value > 0) columnMax = value;
                }
            }
            else
                columnMax = GetTableMax(table, maxColumnName);
            table.Columns.Add(newColumnName, typeof (double));
            // With no usable maximum or fewer than three rows, every cell is NaN, and this path
            // returns without AcceptChanges.
            if (columnMax == null || lastIndex < 2)
            {
                foreach(DataRow row in table.Rows)
                    row[newColumnName] = double.NaN;
                return;
            }
            var max = (double)columnMax;
            // The step spreads max over the rows after the first: 5 rows and a max of 100 give a
            // step of 25, so rising reads 0, 25, 50, 75, 100 and falling reads 100, 75, 50, 25, 0.
            var deltaPerStep = max / lastIndex;
            if (rising)
            {
                var climbAmount = 0.0;
                for (var row = 0; row < lastIndex; row++)
                {
                    table.Rows[row][newColumnName] = climbAmount;
                    climbAmount += deltaPerStep;
                }
                // The last row is set to exactly max rather than the accumulated sum, so rounding
                // in repeated adds cannot leave it short.
                table.Rows[lastIndex][newColumnName] = max;
            }
            else
            {
                for (var row = 0; row < lastIndex; row++)
                {
                    table.Rows[row][newColumnName] = max;
                    max -= deltaPerStep;
                }
                table.Rows[lastIndex][newColumnName] = 0.0;
            }
            table.AcceptChanges();
        }

        /// <summary>
        /// Returns the largest value in the column, or null when there is none. Cells that are null
        /// or the same object as DB.Null are skipped, and the other cells are cast straight to
        /// double.
        /// </summary>
        public static double? GetTableMax(DataTable table, string maxColumn)
        {
            double? columnMax = null;
            foreach (DataRow row in table.Rows)
            {
                var current = row[maxColumn];
                if (current == null || current == DB.Null) continue;
                var currentReal = (double) current;
                if (columnMax == null || currentReal > columnMax)
                    columnMax = currentReal;
            }
            return columnMax;
        }

        /// <summary>
        /// Binary search for the row whose Begin &lt;= target &lt; End, returning the row position
        /// (not the Number column). It relies on rows being sorted and back to back, as
        /// CreateTimeDimension builds them.
        /// </summary>
        public static int? FindTimelineIndexByDate(DataTable timeline, DateTime? target)
        {
            if (target == null) return null;
            if (timeline == null) return null;
            if (timeline.Rows.Count == 0) return null;
            if (target < (DateTime) timeline.Rows[0]["Begin"]) return null;
            // A target equal to the last End passes this check but falls in no half-open row, so
            // the search returns null.
            if (target > (DateTime) timeline.Rows[timeline.Rows.Count - 1]["End"]) return null;
            var start = 0;
            var end = timeline.Rows.Count - 1;
            while (start <= end)
            {
                var midpoint = start + (end - start)/2;
                var midBegin = (DateTime) timeline.Rows[midpoint]["Begin"];
                var midEnd = (DateTime)timeline.Rows[midpoint]["End"];
                if (midBegin <= target && target < midEnd) return midpoint;
                if (target < midBegin) end = midpoint - 1;
                // Since Begin < End, exactly one of the three tests matches, so each pass either
                // returns or narrows the range.
                if (midEnd <= target) start = midpoint + 1;
            }
            return null;
        }
    }
}
