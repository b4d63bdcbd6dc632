/*
 * Builds Batch statements by hand and runs them on the shared PostgreSQL store to pin down how the
 * relational layer carries them out. Each test marks its values with a prefix of its own, because
 * rows from other tests stay in the same String table.
 */
using System;
using System.Data;
using System.Linq;
using ElviRa.Data;
using ElviRa.Relational;
using Xunit;

/// <summary>
/// The batch rules the jobs rest on: variables, row counts, conditions, errors and paging.
/// </summary>
[Collection("PostgreSQL")]
public class RelationalStoreTests
{
    private readonly PostgreSqlSchema _db;

    public RelationalStoreTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    private int AddString(string value)
    {
        // The fixture returns the new String row's serial ID as an object, which is cast to int
        // here.
        return (int)_db.Insert("String", "Value", value);
    }

    [Fact]
    public void AssignedVariableTakesTheLastRowAndKeepsItsValueWhenNoRowMatches()
    {
        // Two rows with the same value, so the assignment meets two rows.
        var first = AddString("assign-a");
        var second = AddString("assign-a");
        var batch = new Batch();
        var found = batch.OutputParameter("found", DbType.Int32);
        var missing = batch.OutputParameter("missing", DbType.Int32);
        var select = new SimpleSelectStatement();
        var strings = select.From("String");
        strings.OnFieldEqual("Value", "assign-a");
        select.OrderBy(strings["ID"], Sort.Ascending);
        // Because the order is ascending, the variable ends with the higher ID, which belongs to
        // the second row.
        select.Assign(found, strings["ID"]);
        batch.Statements.Add(select);
        var none = new SimpleSelectStatement();
        none.From("String").OnFieldEqual("Value", "assign-none");
        // No row matches, so the variable stays at DBNull.
        none.Assign(missing, none["ID"]);
        batch.Statements.Add(none);

        _db.Store.Execute(batch);

        Assert.Equal(second, found.Value);
        Assert.Equal(DBNull.Value, missing.Value);
    }

    [Fact]
    public void ThrowEndsTheBatchAndRollsItBack()
    {
        var batch = new Batch();
        var insert = new InsertStatement("String");
        insert.Insert("Value", "rolled-back");
        batch.Statements.Add(insert);
        var select = new SimpleSelectStatement("String");
        select.WhereEqual(select["Value"], "no-such-string");
        batch.Statements.Add(select);
        // The select before this matched no row, so the row count is 0 and the throw runs; its
        // text reaches the caller as the exception message.
        batch.Statements.Add(new IfStatement(Expression.RowCount().EqualTo(0), new ThrowStatement("Violation'Test'NotFound")));

        var ex = Assert.ThrowsAny<Exception>(() => _db.Store.Execute(batch));
        Assert.Equal("Violation'Test'NotFound", ex.Message);
        // The insert made earlier in the same batch is undone.
        Assert.Equal(0, Count("String", "rolled-back"));
    }

    [Fact]
    public void BrokenUniqueKeyIsAUniquenessException()
    {
        _db.Insert("Login", "ID", 9001, "Username", "unique-user");
        // The second login repeats the username, and the database's unique-key error surfaces as
        // UniquenessException.
        Assert.Throws<UniquenessException>(() => _db.Insert("Login", "ID", 9002, "Username", "unique-user"));
    }

    [Fact]
    public void PagedSelectReturnsOnePageInOrder()
    {
        foreach (var v in new[] { "page-c", "page-a", "page-d", "page-b" })
            AddString(v);
        // With a page size of two, only the top two of the four values in descending order come
        // back: d, then c.
        var select = new PagedSelectStatement { PageSize = 2 };
        var strings = select.From("String");
        var value = select.Select(strings["Value"]);
        // Limits the rows to this test's values, so strings from other tests never land on the
        // page.
        select.Where(Predicate.In(strings["Value"], Expression.List(new[] { "page-a", "page-b", "page-c", "page-d" })));
        select.OrderBy(strings["Value"], Sort.Descending);
        _db.Store.Execute(new Batch { Statements = { select } });

        Assert.Equal(new[] { "page-d", "page-c" }, select.Result.Rows.Cast<DataRow>().Select(r => (string)r[value.Index]));
    }

    [Fact]
    public void UnionLeftJoinAndEmptyListsKeepTheirMeaning()
    {
        AddString("union-a");
        AddString("union-b");
        var union = new SimpleSelectStatement();
        var a = union.From("String");
        union.Select(a["ID"]);
        union.WhereEqual(a["Value"], "union-a");
        // The union's second select adds the second ID, so the derived table U has two rows.
        union.Union = new SimpleSelectStatement();
        var b = union.Union.From("String");
        union.Union.Select(b["ID"]);
        union.Union.WhereEqual(b["Value"], "union-b");

        var select = new SimpleSelectStatement();
        var strings = select.From(union, "U");
        var login = strings.LeftJoin("Login");
        login.OnFieldEqual("ID", strings["ID"]);
        // Counting the joined column counts only matched rows, while the left join keeps both
        // union rows, as the total of 2 shows.
        var count = select.Select(Expression.Count(login["ID"]));
        var all = select.Select(Expression.Count());
        // NOT IN an empty list keeps every row.
        select.Where(Predicate.NotIn(strings["ID"], Expression.List()));
        _db.Store.Execute(new Batch { Statements = { select } });

        Assert.Equal(0, select.Result.Rows[0][count.Index]);
        Assert.Equal(2, select.Result.Rows[0][all.Index]);
    }

    private int Count(string table, string value)
    {
        var select = new SimpleSelectStatement(table);
        var count = select.Select(Expression.Count());
        select.WhereEqual(select["Value"], value);
        _db.Store.Execute(new Batch { Statements = { select } });
        // The count comes back as an int and is unboxed directly.
        return (int)select.Result.Rows[0][count.Index];
    }
}
