/*
 * An asset whose single-value attributes are built as CandidateSingleValueAttribute, while
 * multivalue ones stay plain MultiValueAttribute. Clone goes through the copy constructor, so a
 * copy is also a CandidateAsset and builds its attributes the same way.
 */
using ElviRa.Core.Contract;

namespace ElviRa
{
    public class CandidateAsset : StandardAsset
    {
        public CandidateAsset(IAssetType assettype)
            : base(assettype)
        {
        }

        public CandidateAsset(IAssetType assettype, Oid oid)
            : base(assettype, oid)
        {
        }

        public CandidateAsset(Oid oid)
            : base(oid)
        {
        }

        protected CandidateAsset(StandardAsset other)
            : base(other)
        {
        }

        protected override Attribute BuildAttribute(IAttributeDefinition attribdef)
        {
            if (attribdef.IsMultivalue)
            {
                return new MultiValueAttribute(attribdef, this);
            }

            return new CandidateSingleValueAttribute(attribdef, this);
        }

        public override Asset Clone()
        {
            return new CandidateAsset(this);
        }
    }
}
