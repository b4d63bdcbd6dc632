/*
 * Pairs a stored blob's integer ID with its content hash.
 */
namespace ElviRa.BlobStore {
    public class BlobIdentity
    {
        public int ID;
        public byte[] Hash;
    }
}
