// Stand-in for the host's licensing (ElviRa.Licensing): no licence file or key is read or made.
// Until a caller installs a licence object (only tests do), everything answers unlicensed.
using System;
using System.Collections.Generic;
using ElviRa.Licensing.Managers;

namespace ElviRa.Licensing
{
    public class LicensingSettings
    {
        public static readonly LicensingSettings Unlicensed = new LicensingSettings("Unlicensed", false, 0);

        private static LicensingSettings _current = Unlicensed;
        private readonly HashSet<LicenseQuery> _licensed;

        public LicensingSettings(string edition, bool isTrial, int maxAllowedActiveUsers, params LicenseQuery[] licensed)
        {
            EditionName = edition;
            IsTrial = isTrial;
            MaxAllowedActiveUsers = maxAllowedActiveUsers;
            _licensed = new HashSet<LicenseQuery>(licensed);
        }

        public string EditionName { get; private set; }
        public bool IsTrial { get; private set; }
        public int MaxAllowedActiveUsers { get; private set; }

        public static LicensingSettings Current { get { return _current; } }

        public static string Edition { get { return _current.EditionName; } }

        public static bool IsLicensed(LicenseQuery query) { return _current._licensed.Contains(query); }

        /// <summary>
        /// Puts a licence in force; null goes back to unlicensed.
        /// </summary>
        public static void Install(LicensingSettings settings) { _current = settings ?? Unlicensed; }
    }

    public class LicensingUserLimitExceededException : Exception
    {
        public LicensingUserLimitExceededException() : base("The licensed number of active users is exceeded.") { }
    }
}

namespace ElviRa.Licensing.Managers
{
    public enum LicenseDimension
    {
        Calculation,
        Named
    }

    public sealed class LicenseQuery : IEquatable<LicenseQuery>
    {
        public LicenseQuery(LicenseDimension dimension, string name)
        {
            Dimension = dimension;
            Name = name;
        }

        public LicenseDimension Dimension { get; private set; }
        public string Name { get; private set; }

        public bool Equals(LicenseQuery other) { return other != null && other.Dimension == Dimension && other.Name == Name; }

        public override bool Equals(object obj) { return Equals(obj as LicenseQuery); }

        public override int GetHashCode() { return Dimension.GetHashCode() ^ (Name ?? string.Empty).GetHashCode(); }
    }

    public static class LicenseExtensions
    {
        public static bool IsLicensed(this string name, LicenseDimension dimension)
        {
            return LicensingSettings.IsLicensed(new LicenseQuery(dimension, name));
        }
    }
}
