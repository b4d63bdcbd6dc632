/*
 * Names a NamedBitCollection subtype for rights, copyable from any NamedBitCollection.
 */
namespace ElviRa
{
    public class RightsCollection : NamedBitCollection
    {
        public RightsCollection() { }

        public RightsCollection(NamedBitCollection collection) : base(collection) { }
     }
}
