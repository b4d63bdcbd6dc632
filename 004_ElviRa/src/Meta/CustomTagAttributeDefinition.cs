/*
 * Describes a multivalue attribute whose values are rows of a shared tag table. Rows are told
 * apart by a definition column and kept as history through AuditBegin and AuditEnd. Reads are a
 * projected column, an EXISTS test for filters, or a sub-select joined back to the asset ID.
 * Writes are queued per update: added and removed values collect in lists held in the update's
 * Map, and the first value of each list builds one bulk statement. Original and final value
 * subqueries feed a history check that fires when the two sets differ.
 */
namespace ElviRa.Meta {

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using ElviRa.Relational;
    using ElviRa.Utility;



    internal class CustomTagAttributeDefinition : CustomAttributeDefinition {

        /// <summary>
        /// The four string arguments name the tag table and its definition, key and value columns,
        /// which the rest of the class reads back.
        /// </summary>
        public CustomTagAttributeDefinition(String name, AssetType assettype,
            AttributeType attributetype, bool isreadonly, bool isbasic, bool iscanned)
            : base(name, assettype, attributetype, isreadonly, null, null, null, null, "CustomTag", "Definition",
                "ID", "Value", isbasic, iscanned) {}

        public CustomTagAttributeDefinition(AssetType assettype, CustomTagAttributeDefinition basedef)
            : base(assettype, basedef) {}

        public override bool IsMultivalue {
            get { return true; }
        }

        public override AttributeDefinition OrderByAttribute {
            get { return null; }
        }

        protected override Expression InternalOriginalExpression(AssetUpdateBase update) {
            return OriginalValueExpressionSubquery(update.ID, update.Audit); // SLOW!!
        }

        /// <summary>
        /// Picks the values the asset held just before the moment: AuditBegin must be strictly
        /// earlier, and AuditEnd missing or not earlier. With moment 9, a row open from 5 to 9
        /// counts while a row begun at 9 does not, so values closed by this update stay in the
        /// original set and values it adds stay out.
        /// </summary>
        private SubqueryExpression OriginalValueExpressionSubquery(Expression key, Expression moment) {
            SimpleSelectStatement t2 = new SimpleSelectStatement();

            FromClause clause = t2.From(Table);
            t2.Select(clause[ValueColumn]);

            clause.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            clause.OnFieldEqual(KeyColumn, key);
            clause.On(Predicate.LessThan(clause["AuditBegin"], moment));
            clause.On(Predicate.Or(Predicate.IsNull(clause["AuditEnd"]),
                                  Predicate.GreaterOrEqual(clause["AuditEnd"], moment)));

            return Expression.Subquery(t2);
        }

        /// <summary>
        /// Unlike the original subquery, the final one is keyed only by the asset ID and passes no
        /// moment.
        /// </summary>
        protected override Expression InternalFinalExpression(AssetUpdateBase update) {
            return ValueExpressionSubquery(update.ID); // Always reads the "current" value
        }

        // select
        public override void SetSelect(SelectBuilder builder, AttributeDefinition originator) {
            SelectBuilder inner = SelectTo(builder, originator);
            SelectColumn selectColumn = inner.ProjectionStatement
                .Select(GetField(inner.ProjectionMain), inner.Generate.Alias(Token));
            SelectedAttribute Column = new SimpleSelectedAttribute(originator, selectColumn);
            inner.AddSelectedAttribute(Column);
        }

        /// <summary>
        /// The join comes from CustomJoinTo and is promoted to inner before its value field is
        /// returned, so the projection in SetSelect reads from a required join.
        /// </summary>
        protected override FromClause.Field GetField(AssetJoin join) {
            JoinClause valueJoin = CustomJoinTo(join); // this one has a unique name
            valueJoin.PromoteToInner();
            return valueJoin[ValueColumn];
        }

        public override SelectedAttribute Enlist(AssetJoin join, AttributeDefinition originator) {
            return this.ThrowNotSupported<SelectedAttribute>();
        }

        /// <summary>
        /// The operator is only validated; any non-null value is compared with LIKE whatever op
        /// was. The EXISTS is tied to the asset's ID, this definition and the moment slice, so a
        /// null value with polarity false matches assets holding no tag of this definition.
        /// </summary>
        public override Predicate BuildPredicate(OpType op, bool polarity, object value, SelectStatement statement, AssetJoin join) {
            InequalityAndLikeNotSupported(op);

            FromClause.Field key = join.MainTable["ID"];
            SimpleSelectStatement exn = new SimpleSelectStatement();
            FromClause clause = exn.From(Table, join.Generate.Alias(Token));
            clause.OnFieldEqual(KeyColumn, key);
            clause.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            OnMoment(clause, join.JoinMomentSlice);
            if (value != null)
                clause.On(InternalBuildPredicate(clause[ValueColumn], OpType.LIKE, true, value));
            return polarity ? Predicate.Exists(exn) : Predicate.NotExists(exn);
        }

        /// <summary>
        /// Same test as the overload above, with the key, alias generator and moment slice passed
        /// in rather than read from an AssetJoin.
        /// </summary>
        public override Predicate BuildPredicate(OpType op, bool polarity,
            object value, SelectStatement select, FromClauseWrapper table, IDictionary map, AliasGenerator generate,
            Expression instigator, Expression momentslice, Expression assetIdentity) {
            InequalityAndLikeNotSupported(op);
            FromClause.Field key = table.Key;
            SimpleSelectStatement exn = new SimpleSelectStatement();
            FromClause clause = exn.From(Table, generate.Alias(Token));
            clause.OnFieldEqual(KeyColumn, key);
            clause.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            OnMoment(clause, momentslice);
            if (value != null)
                clause.On(InternalBuildPredicate(clause[ValueColumn], OpType.LIKE, true, value));
            return polarity ? Predicate.Exists(exn) : Predicate.NotExists(exn);
        }

        /// <summary>
        /// Starts a sub-select over this asset type and joins its asset table ID to the outer main
        /// table ID, translated into the sub-select's correlation.
        /// </summary>
        public override SubSelectBuilder CreateSubSelect(SelectBuilder builder,
            AttributeDefinition originator, bool preserveIdentity) {
            SubSelectBuilder result = builder.CreateSubSelect(AssetType, originator);
            FromClause.Field field = builder.SelectionMain.MainTable["ID"];
            FromClause tableOfAssets = AssetType.EnlistAssetTable(result.SelectionMain);
            tableOfAssets.OnFieldEqual("ID", result.Correlation[builder.TranslateKey(field)]);
            return result;
        }
        // multi value add/remove

        protected override void InternalQueueAddValue(AssetUpdateBase update, object value) {
            if (value == DB.Null)
                return;

            // Values already given as expressions pass through; others become literals of the
            // attribute's DbType.
            var lit = value as Expression ?? Expression.Literal(value, DbType);
            var list = update.Added(this);
            list.Add(lit);
            // The list object is the Map key, so only the first value queued for this update
            // builds and registers a statement; later values are only appended to the list.
            if (!update.Map.Contains(list)) {
                var stmt = BuildBulkAddStatement(update, list);
                update.AddMultiMultiUpdate(stmt); // sets the map 
                update.Map.Add(list, stmt);
            }
        }

        /// <summary>
        /// Inserts one open row per listed value, with AuditBegin set to the update's audit moment.
        /// The left join to rows with the same key, definition and value keeps out values already
        /// present: with current value a and list a, b, only b is inserted.
        /// </summary>
        private Statement BuildBulkAddStatement(AssetUpdateBase update, ListExpression values) {
            Vector vector = new Vector(values);
            InsertStatement insert = TrackedInsert(update);
            FromClause clause = insert.From(vector, update.Generate.Alias("added_" + Token));
            FromClause.Field value = clause[vector.FieldName];

            insert.Insert("AuditBegin", update.Audit);
            insert.Insert(DefinitionColumn, DefinitionExpression);
            insert.Insert(KeyColumn, update.ID);
            insert.Insert(ValueColumn, value);

            JoinClause existing = clause.LeftJoin(Table, update.Generate.Alias("existing_" + Table));
            existing.OnFieldEqual(KeyColumn, update.ID);
            existing.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            existing.OnFieldEqual(ValueColumn, value);
            OnMoment(existing, DB.Null);

            insert.Where(Predicate.And(
                Predicate.IsNotNull(value),
                Predicate.IsNull(existing[KeyColumn]))); // Only if they don't exist
            return insert;
        }

        protected override void InternalQueueRemoveValue(AssetUpdateBase update, object value) {
            if (value == DB.Null)
                return;

            var lit = value as Expression ?? Expression.Literal(value, DbType);
            var list = update.Removed(this);
            list.Add(lit);

            if (!update.Map.Contains(list)) {
                var stmt = BuildBulkRemoveStatement(update, list);
                update.AddMultiMultiUpdate(stmt); // sets the map
                update.Map.Add(list, stmt);
            }
        }

        /// <summary>
        /// Rows are closed, not deleted. Each open row of this key and definition whose value is in
        /// the list gets AuditEnd set to the audit moment, so it stays visible to the
        /// original-value subquery. Listed values with no open row change nothing.
        /// </summary>
        private Statement BuildBulkRemoveStatement(AssetUpdateBase update, ListExpression values) {
            Vector vector = new Vector(values);
            UpdateStatement update1 = TrackedUpdate(update);
            FromClause clause = update1.From(vector, update.Generate.Alias("removed_" + Token));
            update1.Update("AuditEnd", update.Audit);
            update1.WhereFieldIsNull("AuditEnd");
            update1.WhereFieldEqual(DefinitionColumn, DefinitionExpression);
            update1.WhereFieldEqual(KeyColumn, update.ID);
            update1.WhereFieldEqual(ValueColumn, clause[vector.FieldName]);
            return update1;
        }

        public override SelectColumn Select(SelectStatement select,
            FromClauseWrapper table, IDictionary map, AliasGenerator generate, Expression instigator, Expression momentslice,
            Expression assetIdentity) {
            return select.Select(JoinToValue(table, map, generate, momentslice)[ValueColumn]);
        }

        /// <summary>
        /// Caches one left join per table instance and attribute in map, keyed by the FromClause
        /// paired with Name plus Table, so repeated selects on the same table reuse one join.
        /// Because it is a left join, assets without a tag still appear, with a null value.
        /// </summary>
        private JoinClause JoinToValue(FromClauseWrapper table, IDictionary map, AliasGenerator generate, Expression momentslice) {
            String tableName = Name + Table;

            FromClause tableInstance = table.Unwrapped;
            Pair key = new Pair(tableInstance, tableName);

            JoinClause valueJoin = (JoinClause)map[key];
            if (valueJoin == null) {
                valueJoin = tableInstance.LeftJoin(Table, generate.Alias(tableName));
                valueJoin.OnFieldEqual(DefinitionColumn, DefinitionExpression);
                valueJoin.OnFieldEqual(KeyColumn, table.Key);
                OnMoment(valueJoin, momentslice);
                map.Add(key, valueJoin);
            }
            return valueJoin;
        }

        /// <summary>
        /// Search hits only open rows of this definition, matching the value by case-insensitive
        /// substring.
        /// </summary>
        protected override void InternalSetFind(String searchText, SearchBuilder searchBuilder) {
            searchBuilder
                .SearchInTable(Table)
                .WhereColumn(ValueColumn).ContainsIgnoringCase(searchText)
                .AndColumn(DefinitionColumn).IsEqualTo(DefinitionExpression)
                .AndColumn("AuditEnd").IsNull();
        }

        protected override Func<IBusinessRuleContext, Predicate> TrackAssetHistoryCheck() {
            return TrackAssetHistoryCheckMultiValue();
        }

        /// <summary>
        /// Takes original values absent from the final set, unions them with final values absent
        /// from the original, and tests for any row. Original a, b against final b, c yields a and
        /// c, so the check is true; identical sets yield nothing.
        /// </summary>
        private Func<IBusinessRuleContext, Predicate> TrackAssetHistoryCheckMultiValue() {
            return ctx => {
                var original = new SimpleSelectStatement();
                original.From(((SubqueryExpression)ctx.Original(this)).SelectStatement, ctx.Generate.Alias("original_"+Token));
                original.Where(Predicate.NotIn(original[ValueColumn], (SubqueryExpression)ctx.Final(this)));

                var final = new SimpleSelectStatement();
                final.From(((SubqueryExpression)ctx.Final(this)).SelectStatement, ctx.Generate.Alias("final_" + Token));
                final.Where(Predicate.NotIn(final[ValueColumn], (SubqueryExpression)ctx.Original(this)));
                
                original.Union = final;

                return Predicate.Exists(original);
            };
        }
    }
}
