/*
 * Defines a multivalue string attribute stored in its own table of key and value rows, with
 * AuditEnd marking rows no longer current. Both constructors record the table and column names,
 * taken from the arguments or from the base definition; search and filtering read them back.
 */
namespace ElviRa.Meta {
	using System;
	using System.Collections;
	using ElviRa.Relational;

	internal class MultiValueNativeStringAttributeDefinition : MultivalueAttributeDefinition {

		public MultiValueNativeStringAttributeDefinition(
			String name, AssetType assettype, AttributeType attributetype, bool isreadonly,
			bool isbasic, String table, String keycolumn, String valuecolumn)
			: base(name, assettype, attributetype, isreadonly, isbasic, table, keycolumn, valuecolumn) {
			Table = table;
			KeyColumn = keycolumn;
			ValueColumn = valuecolumn;
		}

		public MultiValueNativeStringAttributeDefinition(AssetType assettype,
														 MultiValueNativeStringAttributeDefinition basedef)
			: base(assettype, basedef) {
			Table = basedef.Table;
			KeyColumn = basedef.KeyColumn;
			ValueColumn = basedef.ValueColumn;
		}

		/// <summary>
		/// Only open rows are searched, by case-insensitive substring; no definition column is
		/// involved, unlike the shared tag table.
		/// </summary>
		protected override void InternalSetFind(string searchText, SearchBuilder searchBuilder) {
			searchBuilder
				.SearchInTable(Table)
				.WhereColumn(ValueColumn).ContainsIgnoringCase(searchText)
				.AndColumn("AuditEnd").IsNull();
		}

		/// <summary>
		/// Op is only validated, and a non-null value is always compared with LIKE. With a null
		/// value the EXISTS simply asks whether the asset has any row at the moment slice.
		/// </summary>
		public override Predicate BuildPredicate(OpType op, bool polarity, object value, SelectStatement select,
												 FromClauseWrapper table, IDictionary map, AliasGenerator generate,
												 Expression instigator, Expression momentslice, Expression assetIdentity) {
			InequalityAndLikeNotSupported(op);
			FromClause.Field key = table.Key;
			SimpleSelectStatement exn = new SimpleSelectStatement();
			FromClause clause = exn.From(Table, generate.Alias(Token));
			clause.OnFieldEqual(KeyColumn, key);
			OnMoment(clause, momentslice);
			if (value != null)
				clause.On(InternalBuildPredicate(clause[ValueColumn], OpType.LIKE, true, value));
			return polarity ? Predicate.Exists(exn) : Predicate.NotExists(exn);
		}
	}
}
