/*
 * Checks that strings made with Create pass through the localizer resolver, while strings from
 * CreateFromDatabaseString come back unchanged and never call it; without a localizer, a fixed
 * string prints its key in square brackets.
 */
using ElviRa.Localization;
using Xunit;

public class LocalizationTests
{
    private class Upper : ILocalizerResolver
    {
        /// <summary>
        /// Counts Resolve calls so the database-string test can prove that the resolver was never
        /// invoked.
        /// </summary>
        public int Calls;
        public string Resolve(string value) { Calls++; return value.ToUpperInvariant(); }
    }

    [Fact]
    public void FixedStringsGoThroughTheLocalizer()
    {
        var localizer = new Upper();
        var s = AldeRexizableString.Create("Violation'Blob'NotFound");
        Assert.Equal("VIOLATION'BLOB'NOTFOUND", s.ToString(localizer));
        Assert.Equal("[Violation'Blob'NotFound]", s.ToString());
    }

    [Fact]
    public void DatabaseStringsAreNeverLocalized()
    {
        var localizer = new Upper();
        var s = AldeRexizableString.CreateFromDatabaseString("Jane Doe");
        Assert.Equal("Jane Doe", s.ToString(localizer));
        Assert.Equal("Jane Doe", s.ToString());
        Assert.Equal(0, localizer.Calls);
    }
}
