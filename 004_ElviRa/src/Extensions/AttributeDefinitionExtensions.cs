/*
 * Gives a definition's Token, or null for a null definition, without a caller-side null check.
 */
using System;
using System.Linq.Expressions;

namespace ElviRa.Extensions {
    public static class AttributeDefinitionExtensions {

        public static String SafeToken(this IAttributeDefinition definition)
        {
            if (definition != null)
                return definition.Token;
            return null;
        }
    }
}
