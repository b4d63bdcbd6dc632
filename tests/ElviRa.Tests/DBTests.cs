/*
 * Tests the DB wrapper structs that hold a database value or DBNull. Null, DBNull and, for Real,
 * an empty string become DBNull.Value, while strings are parsed into the wrapped type. Reading a
 * null as a plain value throws InvalidCastException. Equality, Min and the IfNull extension are
 * checked as well.
 */
using System;
using ElviRa;
using Xunit;

public class DBTests
{
    [Fact]
    public void WrappersMapNullsToDBNullAndBack()
    {
        Assert.Equal(DBNull.Value, new DB.Int((object)null).Value);
        Assert.Equal(5, new DB.Int("5").Value);
        Assert.Equal(7L, new DB.BigInt((object)7).Value);
        Assert.Equal(DBNull.Value, new DB.Real("").Value);
        Assert.Equal("x", new DB.Str((object)"x").Value);
        Assert.Equal(DBNull.Value, new DB.Str((object)DBNull.Value).Value);
        Assert.Equal(true, new DB.Bit("1").Value);
        var when = new DateTime(2024, 3, 1, 0, 0, 0, DateTimeKind.Utc);
        Assert.Equal(when, new DB.DateTime((object)when).Value);
        // Casting to a nullable type gives null rather than throwing.
        Assert.Null((int?)new DB.Int(DBNull.Value));
    }

    [Fact]
    public void ReadingNullAsPlainValueThrows()
    {
        Assert.Throws<InvalidCastException>(() => new DB.Int().ToInt32());
        Assert.Throws<InvalidCastException>(() => (bool)new DB.Bit((bool?)null));
        Assert.Throws<InvalidCastException>(() => new DB.Int(new object()));
        Assert.False(new DB.Bit().HasValueAndIsTrue);
        // A null wrapper prints as empty text.
        Assert.Equal(string.Empty, new DB.Real().ToString());
    }

    [Fact]
    public void ConversionRules()
    {
        Assert.Equal(2, new DB.Int(2.5).ToInt32());
        // Whitespace is not treated like an empty string; it fails to parse.
        Assert.Throws<FormatException>(() => new DB.Int(" "));
        Assert.Throws<FormatException>(() => new DB.Bit("yes"));
        Assert.True(new DB.Bit("TRUE").ToBoolean());
        // Bit reads "TRUE" regardless of case, and any nonzero number reads as true.
        Assert.True(new DB.Bit(3).ToBoolean());
        // A DateTime of local kind, such as DateTime.Now, is refused.
        Assert.Throws<ArgumentOutOfRangeException>(() => new DB.DateTime(DateTime.Now));
        Assert.Equal(DateTimeKind.Utc, new DB.DateTime("2024-03-01T10:00:00+02:00").ToDateTime().Kind);
        // An offset string is converted to UTC: 10:00 at +02:00 becomes 08:00.
        Assert.Equal(8, new DB.DateTime("2024-03-01T10:00:00+02:00").ToDateTime().Hour);
    }

    [Fact]
    public void EqualityTreatsNullsAlikeAndConvertsOthers()
    {
        Assert.True(new DB.Int() == new DB.Int(DBNull.Value));
        // Two nulls are equal, but null is not equal to zero; Equals converts the other operand,
        // so the string "5" equals 5.
        Assert.False(new DB.Int(0) == new DB.Int());
        Assert.True(new DB.Int(5).Equals("5"));
        Assert.True(new DB.Str("a") == "a");
        var a = new DB.DateTime(new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc));
        // Min with a null operand yields null.
        Assert.True(DB.DateTime.Min(a, new DB.DateTime()).IsNull);
        Assert.Equal(7, DBNull.Value.IfNull(7));
        // A boxed int with a long fallback throws, so a non-null value is not widened to the
        // fallback's type.
        Assert.Throws<InvalidCastException>(() => ((object)5).IfNull(7L));
    }
}
