/*
 * Builds a criterion that matches when any of several attributes contains a value. Apply adds an
 * OR group of Contains terms to a query's filter. GenerateToken builds the same group on a fresh
 * filter only to return its token. A string value is cleaned once in the constructor and reused by
 * both methods.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ElviRa.Utility.Extensions;

namespace ElviRa.Querying {
    public class ContainsCriterion : Criterion {
        private readonly IEnumerable<IAttributeDefinition> _definitions;
        private readonly object _sanitizedValue;

        public ContainsCriterion(IEnumerable<IAttributeDefinition> definitions, object value) {
            _definitions = definitions;
            _sanitizedValue = ReplaceSpecialChars(value);
        }

        public void Apply(IQuery2 query) {
            var orTerm = query.Filter2.Or();
            _definitions.ForEach(def => orTerm.AddOperatorTerm(OpType.Contains, true, def, _sanitizedValue));
        }

        public string GenerateToken(IQuery2 query) {
            QueryFilterTerm orTerm = new QueryFilter2().Or();
            _definitions.ForEach(def => orTerm.AddOperatorTerm(OpType.Contains, true, def, _sanitizedValue));
            return orTerm.Token;
        }

        private static readonly Regex _specialChars = new Regex(@"[^\w.\-_]+", RegexOptions.Compiled);

        public object ReplaceSpecialChars(object value) {
            if (value is string stringValue && value != null) {
                stringValue = _specialChars.Replace(stringValue, " ");
                return stringValue.Trim();
            }

            return value;
        }
    }
}
