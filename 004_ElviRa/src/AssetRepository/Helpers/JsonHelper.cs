/*
 * Splits the top-level properties of an attribute bag into scalar-valued ones and array-valued
 * ones. A JToken is used as is; any other object is first converted with JToken.FromObject.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace ElviRa.AssetRepository.Helpers
{
    internal static class JsonHelper
    {
        public static IList<JProperty> GetScalarProperties(object attributes)
        {
            var attributesToken = attributes is JToken ? (JToken)attributes : JToken.FromObject(attributes);

            // Properties whose values are objects fall into neither group. For
            // {"Name":"x","Owners":[1],"Scope":{}}, the scalar group gets Name, the array group
            // gets Owners, and Scope is left out.
            var propertiesQuery = from token in attributesToken
                                  let jProperty = token as JProperty
                                  where jProperty != null && token.Type == JTokenType.Property && jProperty.Value.Type != JTokenType.Array && jProperty.Value.Type != JTokenType.Object
                                  select token as JProperty;

            return propertiesQuery.ToList();
        }

        public static IEnumerable<JProperty> GetArrayProperties(object attributes)
        {
            var attributesToken = attributes is JToken ? (JToken)attributes : JToken.FromObject(attributes);

            // Unlike GetScalarProperties, this query is returned unevaluated, so it runs again
            // each time it is enumerated.
            var arrayProperties = from token in attributesToken
                                  let jProperty = token as JProperty
                                  where jProperty != null && token.Type == JTokenType.Property && jProperty.Value.Type == JTokenType.Array
                                  select token as JProperty;

            return arrayProperties;
        }
    }
}
