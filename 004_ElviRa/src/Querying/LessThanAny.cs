/*
 * Matches an asset when any of the given attributes is less than the value. Apply adds an OR group
 * of LessThan terms to the query's filter. GenerateToken builds the same group on a separate
 * filter only to read its token.
 */
using System.Collections.Generic;
using ElviRa.Utility.Extensions;

namespace ElviRa.Querying {
    public class LessThanAny : Criterion {
        private readonly IEnumerable<IAttributeDefinition> _definitions;
        private readonly object _value;

        public LessThanAny(IEnumerable<IAttributeDefinition> definitions, object value) {
            _definitions = definitions;
            _value = value;
        }

        public void Apply(IQuery2 query) {
            var orTerm = query.Filter2.Or();
            _definitions.ForEach(def => orTerm.AddOperatorTerm(OpType.LessThan, true, def, _value));
        }

        public string GenerateToken(IQuery2 query) {
            QueryFilterTerm orTerm = new QueryFilter2().Or();
            _definitions.ForEach(def => orTerm.AddOperatorTerm(OpType.LessThan, true, def, _value));
            return orTerm.Token;
        }
    }
}
