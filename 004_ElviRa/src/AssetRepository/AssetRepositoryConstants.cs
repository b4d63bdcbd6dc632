/*
 * Holds the shared string keys and markers used to read bulk YAML command documents and to shape
 * their results. The error keys are the ones CreateFailedCommandOutputNode uses to append failure
 * details to a failed command's output. Being static readonly fields rather than constants, their
 * values are read at run time.
 */
namespace ElviRa.AssetRepository
{
    public static class AssetRepositoryConstants
    {
        public static readonly string AliasPrefix = "@";
        public static readonly string AssetTypeKey = "AssetType";
        public static readonly string AssetUpdateKey = "update";
        public static readonly string AssetExecuteKey = "execute";
        public static readonly string AssetQueryKey = "from";
        public static readonly string AssetOidKey = "oid";
        public static readonly string ConfigKey = "config";
        public static readonly string CountsOnly = "counts-only";
        public static readonly string AssetTypeName = "AssetTypeName";
        public static readonly string ContextOid = "#ContextOid";
        public static readonly string AddKey = "add";
        public static readonly string RemoveKey = "remove";
        public static readonly string FindKey = "find";
        public static readonly string ReplaceKey = "replace";
        public static readonly string ServicesSaveComment = "Modified through api/asset";
        public static readonly string ArgsKey = "args";
        public static readonly string ListKey = "list";
        public static readonly string OpKey = "op";
        /// <summary>
        /// ErrorKey names the object added to a failed command's JSON; ErrorMessageKey and
        /// ErrorSourceCommandIndexKey are the two fields placed inside it.
        /// </summary>
        public static readonly string ErrorKey = "error";
        public static readonly string ErrorMessageKey = "message";
        public static readonly string ErrorStackTraceKey = "stackTrace";
        public static readonly string ErrorSourceCommandIndexKey = "sourceCommandIndex";
        public static readonly string AutoAliasSuffix = "$auto-aliased";
    }
}
