/*
 * Exercises the relational blob store against the shared PostgreSQL fixture. Content saved through
 * Save must come back byte for byte through Retrieve, keyed by its SHA-1 hash, together with its
 * content type, size and cache key. Each test builds its own store over the injected schema. Read
 * drains a blob into a memory stream so that whole arrays can be compared.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using ElviRa.BlobStore;
using ElviRa.Data;
using Xunit;

[Collection("PostgreSQL")]
public class BlobStoreTests
{
    private readonly PostgreSqlSchema _db;

    public BlobStoreTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    private static byte[] Content(int size)
    {
        // Multiplying the index by 7 and keeping the low byte gives a repeating, non-constant
        // pattern, so misordered or dropped bytes fail the comparison; for example, index 37 gives
        // 259, stored as 3.
        return Enumerable.Range(0, size).Select(i => (byte)(i * 7)).ToArray();
    }

    private static byte[] Read(Blob blob)
    {
        var copy = new MemoryStream();
        blob.ReadTo(copy);
        return copy.ToArray();
    }

    [Fact]
    public void SavedBlobIsKeyedByItsHashAndReadsBack()
    {
        var store = new RelationalBlobStore(_db);
        var content = Content(1000);
        var identity = store.Save(new MemoryStream(content), content.Length, "image/png");

        Assert.Equal(SHA1.Create().ComputeHash(content), identity.Hash);
        // Retrieve is called here with the hex text of the hash and elsewhere with the raw hash
        // bytes, so both forms must reach the same blob.
        var blob = store.Retrieve(System.Text.Hex.Encode(identity.Hash));
        Assert.Equal(content, Read(blob));
        Assert.Equal("image/png", blob.ContentType);
        Assert.Equal(content.Length, blob.Size);
        // The cache key is expected to be the saved row's ID as text, not the hash.
        Assert.Equal(identity.ID.ToString(), blob.CacheKey);
    }

    [Fact]
    public void LargeAndEmptyBlobsReadBackWhole()
    {
        var store = new RelationalBlobStore(_db);
        var large = Content(2500000);
        var identity = store.Save(new MemoryStream(large), large.Length, "application/octet-stream");
        Assert.Equal(large, Read(store.Retrieve(identity.Hash)));

        // A zero-length stream must still save, and read back as an empty blob of size 0.
        var empty = store.Save(new MemoryStream(), 0, "text/plain");
        var blob = store.Retrieve(empty.Hash);
        Assert.Equal(0, blob.Size);
        Assert.Empty(Read(blob));
    }

    [Fact]
    public void UnknownKeyIsNotFound()
    {
        var store = new RelationalBlobStore(_db);
        var ex = Assert.ThrowsAny<Exception>(() => store.Retrieve(new byte[20]));
        // The message is compared as the raw violation key, so Retrieve must throw it without
        // localizing it.
        Assert.Equal("Violation'Blob'NotFound", ex.Message);
    }
}
