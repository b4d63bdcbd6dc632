/*
 * Boolean attribute calculation that ignores its initializer and context and always yields
 * constant false, converted implicitly to an Expression.
 */
using ElviRa.Meta;
using ElviRa.Relational;

namespace ElviRa.Calculations {
    public class AlwaysFalse : IAttributeCalculation {
        public void Initialize(IMetaModel meta, IAssetType assetType, string initializer) {}

        public AttributeType ResultType {
            get { return AttributeType.Boolean; }
        }

        public Expression GetExpression(ICalculationContext ctx) {
            return false;
        }

    }
}
