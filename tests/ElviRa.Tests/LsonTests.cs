/*
 * Checks the lenient JSON reader Lson.Default, which accepts unquoted keys and words and
 * single-quoted strings. Objects come back as HybridDictionary, arrays as ArrayList, small
 * integers as int and fractional numbers as double. Null, whitespace-only, number-like and
 * unclosed input each have a defined result.
 */
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using System.Text;
using ElviRa.Utility;
using Xunit;

public class LsonTests
{
    [Fact]
    public void ParsesLenientJsonIntoDictionariesAndLists()
    {
        var result = (IDictionary)Lson.Default.Parse("{ name: 'Story', \"id\": 12, tags: [a, \"b c\", 1.5, true, null], nested: {x: -3} }");
        Assert.IsType<HybridDictionary>(result);
        Assert.Equal("Story", result["name"]);
        // The id must come back as a boxed int, not a long or a double, for this comparison to
        // hold.
        Assert.Equal(12, result["id"]);
        var tags = (IList)result["tags"];
        Assert.IsType<ArrayList>(tags);
        // An unquoted word stays a string, while true, null and 1.5 take their JSON types.
        Assert.Equal(new object[] { "a", "b c", 1.5, true, null }, tags);
        Assert.Equal(-3, ((IDictionary)result["nested"])["x"]);
    }

    [Fact]
    public void ParsesStreamsAndReaders()
    {
        Assert.Equal("v", ((IDictionary)Lson.Default.Parse(new MemoryStream(Encoding.UTF8.GetBytes("{k:v}"))))["k"]);
        Assert.Equal(2, ((IList)Lson.Default.Parse(new StringReader("[1,2]"))).Count);
        // Null input gives null, whereas input of only whitespace gives an empty string.
        Assert.Null(Lson.Default.Parse((string)null));
        Assert.Equal(string.Empty, Lson.Default.Parse("   "));
    }

    [Fact]
    public void StringEscapesAndNumberLikeTokens()
    {
        Assert.Equal("a\"b\n\u0041\u00e9", Lson.Default.Parse("\"a\\\"b\\n\\u0041\\u00e9\""));
        Assert.Equal("it's", Lson.Default.Parse("'it\\'s'"));
        // Short \u escapes take the hex digits that are there.
        Assert.Equal("\u0041z", Lson.Default.Parse("'\\u41z'"));
        // A token starting like a number but not one stays text; a big integer becomes a double.
        Assert.Equal("-x1", Lson.Default.Parse("-x1"));
        // Ten billion does not fit in an int, so it comes back as a double.
        Assert.Equal(1e10, Lson.Default.Parse("10000000000"));
    }

    [Fact]
    public void UnclosedInputEndsTheValue()
    {
        // Neither the array nor the object is closed; the end of input ends both, and the two
        // numbers already read are kept.
        var result = (IDictionary)Lson.Default.Parse("{a: [1, 2");
        Assert.Equal(2, ((IList)result["a"]).Count);
    }
}
