using System;

namespace ElviRa
{
    /// <summary>
    /// Base of the errors the asset layer raises about its own data.
    /// </summary>
    public class V1Exception : Exception
    {
        public V1Exception(string message) : base(message)
        {
        }

        public V1Exception(string message, Exception inner) : base(message, inner)
        {
        }
    }

    public class DataException : V1Exception
    {
        public DataException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// A token or name that the meta model does not know or cannot accept; Token names it.
    /// </summary>
    public class MetaException : V1Exception
    {
        public MetaException(string message, string token) : base(message + ": " + token)
        {
            Token = token;
        }

        public string Token { get; }
    }

    public class OidException : V1Exception
    {
        public OidException(string message) : base(message)
        {
        }
    }

    public class AssetMissingException : DataException
    {
        public AssetMissingException() : base("Asset not found")
        {
        }
    }

    public class NotOnlyAssetException : DataException
    {
        public NotOnlyAssetException(int count) : base("Expected one asset but found " + count)
        {
            Count = count;
        }

        public int Count { get; }
    }
}
