/*
 * Boolean calculation that ANDs attributes of one asset type: Initialize resolves the names once,
 * and GetExpression asks the context for each one's expression and joins them into one And
 * predicate.
 */
using System;
using ElviRa.Meta;
using ElviRa.Relational;

namespace ElviRa.Calculations
{
    public class And : IAttributeCalculation
    {
        private IAttributeDefinition[] _attribdefs;

        public AttributeType ResultType {
            get { return AttributeType.Boolean; }
        }

        public void Initialize(IMetaModel meta, IAssetType assetType, string initializer) {
            // Names are split on commas with no trimming, so "A, B" looks up " B" with its leading
            // space.
            string[] names = initializer.Split(new[] {','});
            _attribdefs = new IAttributeDefinition[names.Length];
            for(int i = 0; i < names.Length; i++) {
                _attribdefs[i] = assetType.GetAttributeDefinition(names[i]);
            }
        }

        public Expression GetExpression(ICalculationContext ctx) {
            LogicPredicate logPred = Predicate.And();
            
            foreach (var definition in _attribdefs)
            {
                logPred.Terms.Add(Predicate.OfExpression(ctx.GetExpression(definition)));
            }

            return Expression.OfPredicate(logPred);
        }
    }
}
