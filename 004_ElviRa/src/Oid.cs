using System;
using System.Globalization;

namespace ElviRa
{
    /// <summary>
    /// Identity of an asset: its asset type and key, and optionally the moment (audit id) of one
    /// version of it. The token form is "Type:key" or "Type:key:moment"; the null Oid is "NULL".
    /// </summary>
    public sealed class Oid
    {
        private const string NullToken = "NULL";

        public static readonly Oid Null = new Oid();

        private readonly IAssetType _assettype;
        private readonly object _key;
        private readonly object _moment;

        /// <summary>
        /// The null Oid, whose key is DB.Null like a missing key read from the store.
        /// </summary>
        private Oid()
        {
            _key = DB.Null;
        }

        public Oid(IAssetType assettype, object key) : this(assettype, key, null)
        {
        }

        public Oid(IAssetType assettype, object key, object moment)
        {
            if (assettype == null)
                throw new ArgumentNullException("assettype");
            if (key == null)
                throw new ArgumentNullException("key");
            _assettype = assettype;
            _key = key;
            _moment = moment;
        }

        public IAssetType AssetType => _assettype;

        public object Key => _key;

        public object Moment => _moment;

        public bool HasMoment => _moment != null;

        public bool IsNull => _assettype == null;

        public Oid Momentless => HasMoment ? new Oid(_assettype, _key) : this;

        /// <summary>
        /// The version of the same asset as it stood at the moment before this one.
        /// </summary>
        public Oid JustBeforeMe()
        {
            if (!HasMoment)
                throw new OidException("Oid has no moment: " + Token);
            return new Oid(_assettype, _key, Convert.ToInt32(_moment, CultureInfo.InvariantCulture) - 1);
        }

        public string Token
        {
            get
            {
                if (IsNull)
                    return NullToken;
                var token = _assettype.Token + ":" + Convert.ToString(_key, CultureInfo.InvariantCulture);
                return HasMoment ? token + ":" + Convert.ToString(_moment, CultureInfo.InvariantCulture) : token;
            }
        }

        public override string ToString() => Token;

        /// <summary>
        /// Reads a token written by <see cref="Token"/>; the asset type is resolved by name. A token
        /// that is malformed or names an unknown asset type throws <see cref="OidException"/>.
        /// </summary>
        public static Oid FromToken(string token, INameResolver resolver)
        {
            if (!TryFromToken(token, resolver, out var oid))
                throw new OidException("Invalid Oid token: " + token);
            return oid;
        }

        public static bool TryFromToken(string token, INameResolver resolver, out Oid oid)
        {
            oid = null;
            if (string.IsNullOrEmpty(token))
                return false;
            if (token == NullToken)
            {
                oid = Null;
                return true;
            }
            var parts = token.Split(':');
            if (parts.Length < 2 || parts.Length > 3)
                return false;
            if (!int.TryParse(parts[1], NumberStyles.None, CultureInfo.InvariantCulture, out var key))
                return false;
            int moment = 0;
            if (parts.Length == 3 && !int.TryParse(parts[2], NumberStyles.None, CultureInfo.InvariantCulture, out moment))
                return false;
            IAssetType assettype;
            try
            {
                assettype = resolver.ResolveName(parts[0]) as IAssetType;
            }
            catch (MetaException)
            {
                return false;
            }
            if (assettype == null)
                return false;
            oid = parts.Length == 3 ? new Oid(assettype, key, moment) : new Oid(assettype, key);
            return true;
        }

        public override bool Equals(object obj)
        {
            var other = obj as Oid;
            if (other is null)
                return false;
            return Equals(_assettype, other._assettype) && Equals(_key, other._key) && Equals(_moment, other._moment);
        }

        public override int GetHashCode()
        {
            return IsNull ? 0 : _assettype.GetHashCode() ^ _key.GetHashCode() ^ (_moment == null ? 0 : _moment.GetHashCode() * 31);
        }

        public static bool operator ==(Oid a, Oid b)
        {
            if (a is null || b is null)
                return a is null && b is null;
            return a.Equals(b);
        }

        public static bool operator !=(Oid a, Oid b) => !(a == b);
    }
}
