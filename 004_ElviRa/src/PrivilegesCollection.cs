/*
 * NamedBitCollection subtype with a default constructor and one that passes an existing collection
 * to the base.
 */
namespace ElviRa
{
    public class PrivilegesCollection : NamedBitCollection
    {
        public PrivilegesCollection()
        {
        }

        public PrivilegesCollection(NamedBitCollection collection) : base(collection)
        {
        }
    }
}
