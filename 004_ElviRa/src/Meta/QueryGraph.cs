/*
 * RecordKey is an ordered list of select columns that identifies a result row; it can extend a
 * parent key and maps to a result DataTable's columns by index. FromClauseWrapper pairs a
 * FromClause with a key column name for post-processing. Obsolete attributes marked as errors
 * block direct indexing and conversion back to FromClause at compile time, and GetHashCode throws
 * at run time, so callers must go through Unwrapped.
 */
namespace ElviRa.Meta {
    using System;
    using System.Data;
    using System.Diagnostics.CodeAnalysis;
    using ElviRa.Relational;
    using ElviRa.Utility;
    using ElviRa.Utility.Extensions;

    internal class RecordKey {
        private readonly SelectColumn[] _selectcolumns;

        public RecordKey(params SelectColumn[] columns) {
            _selectcolumns = columns;
        }

        /// <summary>
        /// Parent columns come first, then the new ones; a two-column parent plus one column gives
        /// three, with the parent's at indices 0 and 1.
        /// </summary>
        public RecordKey(RecordKey parent, params SelectColumn[] columns) {
            _selectcolumns = new SelectColumn[parent._selectcolumns.Length + columns.Length];
            Array.Copy(parent._selectcolumns, 0, _selectcolumns, 0, parent._selectcolumns.Length);
            Array.Copy(columns, 0, _selectcolumns, parent._selectcolumns.Length, columns.Length);
        }

        public int Count { get {
                return this._selectcolumns.Length;
            }
        }

        public SelectColumn this[int index] { get {
                return this._selectcolumns[index];
            }
        }

        /// <summary>
        /// Each column is taken by its SelectColumn.Index, so the table must hold the result
        /// columns in select-list order.
        /// </summary>
        public DataColumn[] RelationKey(DataTable table) {
            var columns = new DataColumn[_selectcolumns.Length];
            for (int n = 0; n < _selectcolumns.Length; ++n) {
                columns[n] = table.Columns[_selectcolumns[n].Index];
            }
            return columns;
        }
    }

    public class FromClauseWrapper {
        // do not use the wrapper inside the package, it only exists for post-processing purposes

        [Obsolete("You might not have the table you THINK you have here. Use \".Unwrapped[]\" instead if you REALLY know what you're doing.", true)]
        public FromClause.Field this[string columnname] { get {
                return this.Table[columnname];
            }
        }

        public FromClause.Field Key { get {
                return Table[KeyName];
            }
        }

        public FromClause Unwrapped { get {
                return this.Table;
            }
        }

        public override string ToString() {
            return $"{Table}->{KeyName}";
        }

        private readonly FromClause Table;
        private readonly string KeyName;
        public readonly bool SupportsBracketing;

        /// <summary>
        /// Uses "ID" as the key name; this constructor is reached through the implicit conversion
        /// from FromClause.
        /// </summary>
        private FromClauseWrapper(FromClause table) : this(table, "ID") {
        }

        public FromClauseWrapper(FromClause table, string keyName) {
            Table = table;
            KeyName = keyName;
            // Bracketing is off for any table whose name starts with "AssetAudit", compared
            // ordinally.
            SupportsBracketing = !table.TableName.StartsWithOrdinal("AssetAudit");
        }

        public FromClauseWrapper(FromClause table, string keyName, bool supportsBracketing) {
            Table = table;
            KeyName = keyName;
            SupportsBracketing = supportsBracketing;
        }

        [Obsolete("You might not have the table you THINK you have here. Use \".Unwrapped\" instead if you REALLY know what you're doing.", true)]
        public static implicit operator FromClause(FromClauseWrapper wrapper) {
            return wrapper.Table;
        }

        public static implicit operator FromClauseWrapper(FromClause table) {
            return new FromClauseWrapper(table);
        }

        public void PromoteToInner(FromClauseWrapper table) {
            Table.PromoteToInner(table.Table);
        }

        public void PromoteToInner(FromClause table) {
            Table.PromoteToInner(table);
        }

        /// <summary>
        /// Equals is not overridden, so wrappers compare by reference; hashing is refused outright.
        /// </summary>
        public override int GetHashCode() {
            throw new NotSupportedException("Don't use me as a dictionary key. Use \".Unwrapped\" if you REALLY know what you're doing.");
        }
    }
}
