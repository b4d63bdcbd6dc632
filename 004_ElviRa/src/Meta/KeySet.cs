/*
 * Key sets keep selection keys in a table inside the batch. An insert statement built from the
 * selection fills one column per enlisted expression, and the projection reads each one back by
 * the column name that enlisting returns. Create picks the implementation from
 * Configuration.KeySetStyle. The temp-table and table-variable styles define columns as they are
 * enlisted, while the Udtt style maps them onto fixed columns of a predefined table type.
 */
namespace ElviRa.Meta {
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using ElviRa.Relational;

    internal abstract class KeySet {
        public abstract string Key { get; }
        public abstract Source Table { get; }

        public abstract TableColumn CreateRowNumber();
        public abstract string EnlistKey(SelectColumn keycol);
        public abstract string EnlistKey(FromClause.Field field);
        public abstract void Reset();

        /// <summary>
        /// An unrecognised style falls through to the default label and gets a temp table.
        /// </summary>
        public static KeySet Create(SelectStatement select, Batch batch, AliasGenerator generate) {
            switch (Configuration.KeySetStyle) {
                default:
                case Configuration.KeySetStyles.TempTable:
                    return new TempTableKeySet(select, batch, generate);
                case Configuration.KeySetStyles.TableVariable:
                    return new TableVariableKeySet(select, batch, generate);
                case Configuration.KeySetStyles.Udtt:
                    return new UdttKeySet(select, batch, generate);
            }
        }
    }

    internal class InlineDefinedKeySet : KeySet {
        private readonly InlineDefinedTable _keyset;
        private readonly InsertStatement _insert;
        private readonly string _rownum;
        /// <summary>
        /// Enlisted aliases in enlistment order; Key picks the first one that was enlisted as a
        /// key.
        /// </summary>
        private readonly IList<EnlistedAlias> _enlistedAliases = new List<EnlistedAlias>();

        /// <summary>
        /// The table and its insert statement go into the batch at construction, so the insert sits
        /// at the point in the batch where the key set was created.
        /// </summary>
        protected InlineDefinedKeySet(SelectStatement select, Batch batch, AliasGenerator generate, InlineDefinedTable keysetTable) {
            _keyset = keysetTable;
            _rownum = generate.Alias("rownum");
            _insert = new InsertStatement(select, _keyset);
            batch.TempTables.Add(_keyset);
            batch.Statements.Add(_insert);
        }

        public override Source Table => _keyset;

        /// <summary>
        /// Defines an identity column named by the generated rownum alias, which the table numbers
        /// as the insert adds rows.
        /// </summary>
        public override TableColumn CreateRowNumber() {
            return _keyset.DefineIdentityColumn(_rownum, false);
        }

        public override string EnlistKey(SelectColumn keycol) {
            return Enlist(keycol.Expression, keycol.Alias, pk: true);
        }

        /// <summary>
        /// The column is named after the source alias and column, for example "a1" and
        /// "NextAuditID" give "a1_NextAuditID".
        /// </summary>
        public override string EnlistKey(FromClause.Field field) {
            string alias = field.From.Alias + "_" + field.ColumnName;
            return Enlist(field, alias, pk: false);
        }

        /// <summary>
        /// Defines an Int32 column and its insert value only for an alias not yet seen; a repeated
        /// alias returns the existing column and ignores the new expression.
        /// </summary>
        private string Enlist(Expression expr, string alias, bool pk) {
            if (!_enlistedAliases.Select(enlisted => enlisted.Alias).Contains(alias)) {
                _keyset.DefineColumn(alias, DbType.Int32, pk);
                _insert.Insert(alias, expr);
                _enlistedAliases.Add(new EnlistedAlias { Alias = alias, IsKey = pk });
            }
            return alias;
        }

        public override string Key {
            get {
                // With no key enlisted, FirstOrDefault gives the default struct, so this returns
                // null.
                return _enlistedAliases.FirstOrDefault(enlisted => enlisted.IsKey).Alias;
            }
        }

        /// <summary>
        /// Clears the column definitions, primary key, insert columns and enlisted aliases, but the
        /// table and the insert stay in the batch, so later enlisting refills the same statement.
        /// </summary>
        public override void Reset() {
            _keyset.Columns.Clear();
            _keyset.PrimaryKey.Clear();
            _insert.InsertColumns.Clear();
            _enlistedAliases.Clear();
        }

        private struct EnlistedAlias { public string Alias; public bool IsKey; }
    }

    internal class TempTableKeySet : InlineDefinedKeySet {
        public TempTableKeySet(SelectStatement select, Batch batch, AliasGenerator generate)
            : base(select, batch, generate, new TempTable(generate.Alias("KeySet"))) {
        }
    }

    internal class TableVariableKeySet : InlineDefinedKeySet {
        public TableVariableKeySet(SelectStatement select, Batch batch, AliasGenerator generate)
            : base(select, batch, generate, new TableVariable(generate.Alias("KeySet"))) {
        }
    }

    /// <summary>
    /// Uses a predefined table type with four key columns, four non-key columns and a rownum
    /// column, so no columns are defined at run time.
    /// </summary>
    internal class UdttKeySet : KeySet {
        private const string UDTT = "dbo.__keyset_r_4_4";
        private static readonly string[] KeyCols = new[] { "k1", "k2", "k3", "k4" };
        private static readonly string[] NonkeyCols = new[] { "n1", "n2", "n3", "n4" };
        private const string RownumCol = "rownum";
        private readonly UserDefinedTableVariable _keyset;
        private readonly InsertStatement _insert;
        private int _keyCount = 0;
        private int _nonkeyCount = 0;
        private readonly IDictionary<string, string> _enlistedAliases = new Dictionary<string, string>();

        public UdttKeySet(SelectStatement select, Batch batch, AliasGenerator generate) {
            _keyset = new UserDefinedTableVariable(generate.Alias("KeySet"), UDTT);
            _insert = new InsertStatement(select, _keyset);
            batch.TempTables.Add(_keyset);
            batch.Statements.Add(_insert);
        }

        public override Source Table => _keyset;

        /// <summary>
        /// Only describes the type's existing rownum column; nothing is added to the table or the
        /// insert.
        /// </summary>
        public override TableColumn CreateRowNumber() {
            return new TableColumn(RownumCol, DbType.Int32, unique: true);
        }

        public override string EnlistKey(SelectColumn keycol) {
            return Enlist(expr: keycol.Expression, alias: keycol.Alias, pk: true);
        }

        public override string EnlistKey(FromClause.Field field) {
            string alias = field.From.Alias + "_" + field.ColumnName;
            return Enlist(field, alias, pk: false);
        }

        /// <summary>
        /// A new alias takes the next free k or n column, and the type's column name is returned
        /// instead of the alias. Enlisting key "ID", field "a1_AuditEnd" and key "Audit" gives k1,
        /// n1 and k2. A fifth key or a fifth non-key alias overruns the array and throws
        /// IndexOutOfRangeException.
        /// </summary>
        private string Enlist(Expression expr, string alias, bool pk) {
            if (!_enlistedAliases.TryGetValue(alias, out var tvpcol)) {
                if (pk) {
                    tvpcol = KeyCols[_keyCount++];
                } else {
                    tvpcol = NonkeyCols[_nonkeyCount++];
                }
                _insert.Insert(tvpcol, expr);
                _enlistedAliases.Add(alias, tvpcol);
            }
            return tvpcol;
        }

        /// <summary>
        /// Always k1, because the first enlisted key takes it.
        /// </summary>
        public override string Key { get {
                return KeyCols[0];
            }
        }

        /// <summary>
        /// Resetting the counters means the next enlisted key takes k1 again.
        /// </summary>
        public override void Reset() {
            _keyCount = _nonkeyCount = 0;
            _insert.InsertColumns.Clear();
            _enlistedAliases.Clear();
        }
    }
}
