/*
 * Object helpers: checking a value against a relation attribute's target type, parsing anything to
 * an int by its string form, and telling lists from strings.
 */
using System;
using System.Collections;

namespace ElviRa.Extensions {
    public static class ObjectExtensions {
        public static bool IsAssignableTo(this object value, IAttributeDefinition definition) {
            if(AttributeType.Relation != definition.AttributeType)
                return true; // Short circuit - not a relation so nothing to check

            // Relation values must be Oids, as they are cast directly; a null Oid is always
            // accepted.
            Oid oid = (Oid) value;
            return oid.IsNull || oid.AssetType.Is(definition.RelatedAssetType);
        }

        public static int? TryInt(this object value) {
            if (value == null) return null;
            int i;
            if (int.TryParse(value.ToString(), out i)) return i;
            return null;
        }

        public static bool IsList(this object value) {
            return value is IEnumerable && !(value is String);
        }
    }
}
