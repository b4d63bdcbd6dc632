/*
 * Exercises the profile tree: XML loaded into system and user stores under a chosen root, path
 * resolution, the layered and switching stores, and the enumerating wrappers. Profiles are reached
 * by path strings relative to a node, where a leading slash makes a path absolute and ".." and "."
 * work as in file paths. Reading a path that has no value gives null instead of failing, and
 * setting null clears a value.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using ElviRa.Profile;
using ElviRa.Profile.XML;
using Xunit;

public class ProfileTests
{
    /// <summary>
    /// Each XML element becomes a profile node with its value attribute. Colors holds two numbered
    /// items, and the MenuChildren entries name the Menu children in the order the last enumeration
    /// test reads them.
    /// </summary>
    private const string Xml =
        "<Profiles><Other value='x'/><System><Colors value='2'><Item0 value='red'/><Item1 value='blue'/></Colors>" +
        "<Menu><MenuChildren value='Open,Save'/><MenuChildren1 value='Quit'/><Open value='o'/><Save value='s'/><Quit value='q'/></Menu>" +
        "</System></Profiles>";

    private static XmlProfileLoader Loader(string xml, string root)
    {
        return new XmlProfileLoader(new MemoryStream(Encoding.UTF8.GetBytes(xml)), root);
    }

    private static SystemProfileStore Baseline()
    {
        var store = new SystemProfileStore();
        // Loading from /System puts its children at the store's root, so Other, which lies outside
        // that root, is not loaded.
        store.LoadBaseline(Loader(Xml, "/System"));
        return store;
    }

    [Fact]
    public void XmlProfileLoadsIntoStoreUnderItsRoot()
    {
        var root = Baseline().RootProfile;
        Assert.Equal("2", root["Colors"].Value);
        Assert.Equal("blue", root["Colors/Item1"].Value);
        // Paths are relative to the chosen root and carry no System prefix.
        Assert.Equal("/Colors/Item1", root["Colors/Item1"].Path);
        Assert.Null(root["Other"].Value);
    }

    [Fact]
    public void XmlProfileLoadsFromFile()
    {
        var file = Path.GetTempFileName();
        try
        {
            File.WriteAllText(file, Xml);
            var store = new UserProfileStore();
            // An empty root loads everything under Profiles, so System stays a path segment.
            store.Load(new XmlProfileLoader(file, ""));
            Assert.Equal("x", store.RootProfile["Other"].Value);
            Assert.Equal("red", store.RootProfile["/System/Colors/Item0"].Value);
        }
        finally
        {
            File.Delete(file);
        }
    }

    [Fact]
    public void MissingRootLoadsNothing()
    {
        var store = new UserProfileStore();
        // A root that names no node leaves the store empty and raises nothing.
        store.Load(Loader(Xml, "System/Nowhere"));
        Assert.Null(store.RootProfile["Colors"].Value);
    }

    [Fact]
    public void BaselineRepeatingAPathFailsToLoad()
    {
        var store = new SystemProfileStore();
        // A baseline that repeats a path is refused.
        Assert.Throws<ArgumentException>(() => store.LoadBaseline(Loader("<r><a value='1'/><a value='2'/></r>", "")));
    }

    [Fact]
    public void SystemStoreClearRestoresBaselineAndRaisesChange()
    {
        var store = Baseline();
        var changes = 0;
        store.ValueChanged += (s, e) => changes++;
        var colors = store.RootProfile["Colors/Item0"];
        colors.Value = "green";
        Assert.Equal("green", colors.Value);
        // Clearing an override in the system store brings back the baseline value instead of null.
        colors.Value = null;
        Assert.Equal("red", colors.Value);
        var added = store.RootProfile["New"];
        added.Value = "n";
        added.Value = null;
        Assert.Null(added.Value);
        // Each of the four assignments raised one change, the two clears included.
        Assert.Equal(4, changes);
    }

    [Fact]
    public void UserStoreOverlayFallsBackToSystemValues()
    {
        var user = new UserProfileStore();
        IProfileStore layered = new LayeredProfileStore(user, Baseline());
        // A node built directly on the layered store reads through it: the user store first, then
        // the system store.
        var item = new ProfileNode(layered, ProfilePath.GetAbsolute(new[] { "Colors", "Item1" })) as IProfile;
        Assert.Equal("blue", item.Value);
        item.Value = "cyan";
        Assert.Equal("cyan", item.Value);
        // The write went only to the user store.
        Assert.Equal("cyan", user.RootProfile["Colors/Item1"].Value);
        item.Value = null;
        Assert.Equal("blue", item.Value);
    }

    [Fact]
    public void PathsResolveRelativeAbsoluteAndDotDot()
    {
        var root = Baseline().RootProfile;
        // Relative to Colors, the path goes up to the root, back into Colors, stays put, then
        // enters Item0, which gives /Colors/Item0.
        var item = root["Colors"]["../Colors/./Item0"];
        Assert.Equal("/Colors/Item0", item.Path);
        Assert.Equal("Colors", item.Parent.Name);
        Assert.Equal("2", item["/Colors"].Value);
        Assert.Null(root.Parent);
        // The empty path is the node itself.
        Assert.Same(root, root[""]);
    }

    private class KeyProvider : IProfileKeyProvider
    {
        public string ProfileKey { get; set; }
        public bool HasSignificance { get; set; }
    }

    [Fact]
    public void SwitchingStoreKeepsFirstChoiceAndPrefersKeyedValues()
    {
        var backing = new UserProfileStore();
        var a = ProfilePath.GetAbsolute(new[] { "a" });
        ((IProfileStore)backing).SetValue(a, "plain");
        var keys = new KeyProvider { ProfileKey = "k", HasSignificance = true };
        var switching = new SwitchingProfileStore(keys, backing);
        Assert.Equal("plain", switching.GetValue(a));
        // With a significant key, the write goes under k/a in the backing store, and the unkeyed
        // value stays as it was.
        switching.SetValue(a, "keyed");
        Assert.Equal("keyed", switching.GetValue(a));
        Assert.Equal("keyed", backing.RootProfile["k/a"].Value);
        Assert.Equal("plain", backing.RootProfile["a"].Value);
        keys.HasSignificance = false;
        // Once the store has chosen the keyed branch, turning significance off does not switch it
        // back.
        Assert.Equal("keyed", switching.GetValue(a));
    }

    [Fact]
    public void EnumeratedAndChildEnumeratingProfilesListTheirChildren()
    {
        var store = new UserProfileStore();
        store.Load(Loader(Xml, "System"));
        var root = store.RootProfile;
        // Count comes from the Colors value "2", and the items come from Item0 and Item1.
        var colors = new EnumeratedProfile(root["Colors"]);
        Assert.Equal(2, colors.Count);
        Assert.Equal(new[] { "red", "blue" }, colors.Cast<IProfile>().Select(p => p.Value));
        // Setting the count to zero clears the Colors value; a negative count is refused.
        colors.Count = 0;
        Assert.Null(root["Colors"].Value);
        Assert.Throws<ArgumentOutOfRangeException>(() => colors.Count = -1);

        var menu = new ChildEnumeratingProfile(root["Menu"]);
        Assert.Equal(new[] { "o", "s", "q" }, menu.Select(p => p.Value));
    }

    [Fact]
    public void LayeredProfileReadsTopmostValue()
    {
        var user = new UserProfileStore().RootProfile;
        var layered = new LayeredProfile(user, Baseline().RootProfile);
        Assert.Equal("red", layered["Colors/Item0"].Value);
        // A write through the layered profile lands in the first profile (the user one) and hides
        // the baseline value.
        layered["Colors/Item1"].Value = "pink";
        Assert.Equal("pink", user["Colors/Item1"].Value);
        Assert.Equal("pink", layered["Colors/Item1"].Value);
    }

    [Fact]
    public void EmptyProfileDiscardsWrites()
    {
        IProfile empty = new EmptyProfile();
        // The write is dropped without error.
        empty["a/b"].Value = "x";
        Assert.Null(empty["a/b"].Value);
    }
}
