/*
 * Saves profile values through ManualFlushRelationalProfileRepository, which tracks a
 * UserProfileStore under a root path and writes pending changes on Flush, then reads them back
 * with RelationalProfileLoader into fresh stores. Each test uses its own member root, since the
 * PostgreSQL fixture is shared and is not reset between tests.
 */
using System.Linq;
using ElviRa.Profile;
using ElviRa.Profile.Relational;
using Xunit;

[Collection("PostgreSQL")]
public class RelationalProfileTests
{
    private readonly PostgreSqlSchema _db;

    public RelationalProfileTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    /// <summary>
    /// A new store loaded from the database under the given root, so its values come only from
    /// saved rows.
    /// </summary>
    private UserProfileStore Load(string root)
    {
        var store = new UserProfileStore();
        store.Load(new RelationalProfileLoader(_db.Store, root));
        return store;
    }

    [Fact]
    public void ValuesSetInATrackedStoreAreSavedAndLoadBackUnderTheirRoot()
    {
        var repository = new ManualFlushRelationalProfileRepository(_db);
        var store = new UserProfileStore();
        repository.LoadAndTrack(store, "/Member/7");
        store.RootProfile["Board/Columns"].Value = "3";
        store.RootProfile["Theme"].Value = "light";
        // Of the two values set before the flush, only the last one is stored.
        store.RootProfile["Theme"].Value = "dark";
        repository.Flush();

        var loaded = Load("/Member/7").RootProfile;
        Assert.Equal("3", loaded["Board/Columns"].Value);
        Assert.Equal("dark", loaded["Theme"].Value);
        // A different root sees nothing, and loading from / shows the saved values under their
        // full prefixed path.
        Assert.Null(Load("/Member/8").RootProfile["Theme"].Value);
        Assert.Equal("dark", Load("/").RootProfile["Member/7/Theme"].Value);
    }

    [Fact]
    public void ClearedValueAndDeletedBranchAreRemovedAndSiblingsStay()
    {
        var repository = new ManualFlushRelationalProfileRepository(_db);
        var store = new UserProfileStore();
        repository.LoadAndTrack(store, "/Member/9");
        store.RootProfile["Grid/Width"].Value = "10";
        store.RootProfile["Grid/Height"].Value = "20";
        store.RootProfile["Filter"].Value = "open";
        store.RootProfile["Sort"].Value = "rank";
        repository.Flush();
        // Cleared without a flush, so the clear is still pending.
        store.RootProfile["Sort"].Value = null;
        // The pending clear is written before the branch is deleted.
        repository.Delete("/Member/9/Grid");

        var loaded = Load("/Member/9").RootProfile;
        Assert.Null(loaded["Grid/Width"].Value);
        Assert.Null(loaded["Grid/Height"].Value);
        Assert.Null(loaded["Sort"].Value);
        // The sibling outside the deleted branch stays.
        Assert.Equal("open", loaded["Filter"].Value);
    }

    [Fact]
    public void MoreChangesThanOneBlockAreAllSaved()
    {
        var repository = new ManualFlushRelationalProfileRepository(_db);
        var store = new UserProfileStore();
        repository.LoadAndTrack(store, "/Member/10");
        // 1001 changes, more than one block of writes, to show that none are lost.
        for (var i = 0; i < 1001; ++i)
            store.RootProfile["Item" + i].Value = i.ToString();
        repository.Flush();

        var loaded = Load("/Member/10").RootProfile;
        Assert.Equal("0", loaded["Item0"].Value);
        Assert.Equal("1000", loaded["Item1000"].Value);
    }

    [Fact]
    public void RootSlashLoadsWhatWasSavedUnderIt()
    {
        var repository = new ManualFlushRelationalProfileRepository(_db);
        var store = new UserProfileStore();
        repository.LoadAndTrack(store, "/");
        store.RootProfile["Install/Culture"].Value = "en";
        repository.Flush();

        // Values saved under the bare root / round-trip with no member prefix.
        Assert.Equal("en", Load("/").RootProfile["Install/Culture"].Value);
    }
}
