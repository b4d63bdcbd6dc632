using System;
using System.Collections;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace ElviRa
{
    /// <summary>
    /// An asset as a caller of the repository sees it: a type name, an Oid token once saved, and
    /// attribute values by name.
    /// </summary>
    public interface IAssetBase
    {
        string AssetTypeName { get; }
        string OidToken { get; }
        object Attributes { get; }
        object this[string attributeName] { get; set; }

        /// <summary>
        /// Adds one value, an Oid token or a name, to a relation of the asset.
        /// </summary>
        void AddRelatedAssetByReference(string attributeName, string reference);
    }

    /// <summary>
    /// Keeps the attributes as a JSON object, so they can be handed to the repository to create an
    /// asset. Relation values are kept as Oid tokens.
    /// </summary>
    public class AssetBase : IAssetBase
    {
        private readonly JObject _attributes;

        /// <param name="attributes">An object or JSON object whose properties are attribute values, or null.</param>
        public AssetBase(string assetTypeName, object attributes)
        {
            AssetTypeName = assetTypeName;
            _attributes = attributes == null ? new JObject()
                : attributes is JObject json ? (JObject)json.DeepClone()
                : JObject.FromObject(attributes);
        }

        public AssetBase(string assetTypeName, string oidToken) : this(assetTypeName, (object)null)
        {
            OidToken = oidToken;
        }

        public string AssetTypeName { get; }

        public string OidToken { get; set; }

        public object Attributes => _attributes;

        public object this[string attributeName]
        {
            get
            {
                var token = _attributes[attributeName];
                return token is JValue value ? value.Value : token;
            }
            set { _attributes[attributeName] = ToJson(value); }
        }

        public void AddRelatedAssetByReference(string attributeName, string reference)
        {
            if (!(_attributes[attributeName] is JArray references))
                _attributes[attributeName] = references = new JArray();
            references.Add(reference);
        }

        /// <summary>
        /// An attribute value as JSON: an Oid as its token, a list as an array, an enum or any
        /// other object that is not a plain value as its text.
        /// </summary>
        internal static JToken ToJson(object value)
        {
            switch (value)
            {
                case null:
                case DBNull _:
                    return JValue.CreateNull();
                case Oid oid:
                    return oid.IsNull ? JValue.CreateNull() : new JValue(oid.Token);
                case string text:
                    return new JValue(text);
                case IEnumerable values:
                    return new JArray(values.Cast<object>().Select(ToJson));
                case DateTime _:
                case bool _:
                    return new JValue(value);
                default:
                    return value is IConvertible && !(value is Enum) ? new JValue(value) : new JValue(value.ToString());
            }
        }

        public override string ToString() => OidToken ?? AssetTypeName;
    }
}
