/*
 * Holds the Meta layer's feature switches and key set storage styles as static readonly fields.
 * Each is read once through Utility.Configuration under an "ElviRa.Meta." key, with the second
 * argument as its default. The values are fixed when the class is first used, so a changed setting
 * needs a fresh load of the type.
 */
using ElviRa.Utility;

namespace ElviRa.Meta {
    internal class Configuration {
        public static readonly bool HistoricalAssetTypeLimiting =
            Utility.Configuration.GetBool("ElviRa.Meta.HistoricalAssetTypeLimiting", false);

        public static readonly bool HistoricalBracketing =
            Utility.Configuration.GetBool("ElviRa.Meta.HistoricalBracketing", false);

        public static readonly bool SkipNoopUpdates =
            Utility.Configuration.GetBool("ElviRa.Meta.SkipNoopUpdates", true);

        public static readonly bool VerifyCustomRelationHistoryIntegrity =
            Utility.Configuration.GetBool("ElviRa.Meta.VerifyCustomRelationHistoryIntegrity", false);

        public static readonly bool TopOneSingleAssetResult =
            Utility.Configuration.GetBool("ElviRa.Meta.TopOneSingleAssetResult", true);

        /// <summary>
        /// All five style settings share the KeySetStyles enum below and default to TempTable.
        /// </summary>
        public static readonly KeySetStyles KeySetStyle =
            Utility.Configuration.GetEnum("ElviRa.Meta.KeySetStyle", KeySetStyles.TempTable);

        public static readonly KeySetStyles TagKeySetStyle =
            Utility.Configuration.GetEnum("ElviRa.Meta.TagKeySetStyle", KeySetStyles.TempTable);

        public static readonly KeySetStyles EventLogStyle =
            Utility.Configuration.GetEnum("ElviRa.Meta.EventLogStyle", KeySetStyles.TempTable);

        public static readonly KeySetStyles SearchResultsStyle =
            Utility.Configuration.GetEnum("ElviRa.Meta.SearchResultsStyle", KeySetStyles.TempTable);

        public static readonly KeySetStyles TrackedTableStyle =
            Utility.Configuration.GetEnum("ElviRa.Meta.TrackedTableStyle", KeySetStyles.TempTable);

        /// <summary>
        /// The three forms a key set style may take, chosen per purpose by the five fields above.
        /// </summary>
        public enum KeySetStyles {
            TempTable,
            TableVariable,
            Udtt
        }
    }
}
