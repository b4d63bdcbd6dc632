// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the part
// of an attribute definition that builds relational statements, which ElviRa's own definition
// kinds override. The stand-in's services answer queries from memory and never run these; they
// build the plain single-table forms: values in ValueColumn of Table, keyed by KeyColumn, told
// apart by DefinitionColumn, versioned by AuditBegin and AuditEnd.
using System;
using System.Collections;
using System.Data;
using ElviRa.Relational;

namespace ElviRa.Meta
{
    internal abstract partial class AttributeDefinition
    {
        protected DbType DbType
        {
            get
            {
                switch (AttributeType)
                {
                    case AttributeType.Relation:
                    case AttributeType.Rank:
                    case AttributeType.Opaque:
                        return DbType.Int32;
                    case AttributeType.Numeric:
                        return DbType.Double;
                    case AttributeType.Date:
                        return DbType.DateTime;
                    case AttributeType.Boolean:
                        return DbType.Boolean;
                    case AttributeType.State:
                        return DbType.Byte;
                    case AttributeType.LongInt:
                        return DbType.Int64;
                    case AttributeType.Blob:
                        return DbType.Binary;
                    default:
                        return DbType.String;
                }
            }
        }

        /// <summary>
        /// The definition's token, which tells its rows apart in a shared table.
        /// </summary>
        protected Expression DefinitionExpression => Expression.Literal(Token, DbType.String);

        private string Column => ValueColumn ?? Name;

        protected virtual Expression InternalOriginalExpression(AssetUpdateBase update) => ValueExpressionSubquery(update.ID);

        protected virtual Expression InternalFinalExpression(AssetUpdateBase update) => ValueExpressionSubquery(update.ID);

        /// <summary>
        /// The live value of the asset with this key.
        /// </summary>
        protected Expression ValueExpressionSubquery(Expression key)
        {
            var select = new SimpleSelectStatement();
            var from = select.From(Table ?? AssetType.Token);
            select.Select(from[Column]);
            from.OnFieldEqual(KeyColumn ?? "ID", key);
            if (DefinitionColumn != null)
                from.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            OnMoment(from, Expression.Null());
            return Expression.Subquery(select);
        }

        /// <summary>
        /// Rows live at the moment; a null moment means the rows live now.
        /// </summary>
        protected void OnMoment(FromClause clause, Expression moment)
        {
            if (moment == null || ReferenceEquals(moment, Expression.Null()))
            {
                clause.On(Predicate.IsNull(clause["AuditEnd"]));
                return;
            }
            clause.On(Predicate.LessOrEqual(clause["AuditBegin"], moment));
            clause.On(Predicate.Or(Predicate.IsNull(clause["AuditEnd"]), Predicate.GreaterThan(clause["AuditEnd"], moment)));
        }

        protected SelectBuilder SelectTo(SelectBuilder builder, AttributeDefinition originator) => builder;

        protected virtual FromClause.Field GetField(AssetJoin join) => Table == null ? join.MainTable[Column] : CustomJoinTo(join)[Column];

        /// <summary>
        /// Joins this definition's table to the asset's, once per join.
        /// </summary>
        protected JoinClause CustomJoinTo(AssetJoin join)
        {
            var key = Token;
            if (join.Joined.TryGetValue(key, out var existing))
                return (JoinClause)existing;
            var clause = join.MainTable.LeftJoin(Table, join.Generate.Alias(Name + Table));
            clause.OnFieldEqual(KeyColumn, join.MainTable["ID"]);
            if (DefinitionColumn != null)
                clause.OnFieldEqual(DefinitionColumn, DefinitionExpression);
            OnMoment(clause, join.JoinMomentSlice);
            join.Joined.Add(key, clause);
            return clause;
        }

        public virtual void SetSelect(SelectBuilder builder, AttributeDefinition originator)
        {
            var inner = SelectTo(builder, originator);
            var column = inner.ProjectionStatement.Select(GetField(inner.ProjectionMain), inner.Generate.Alias(Token));
            inner.AddSelectedAttribute(new SimpleSelectedAttribute(originator, column));
        }

        public virtual SelectedAttribute Enlist(AssetJoin join, AttributeDefinition originator)
        {
            return new SimpleSelectedAttribute(originator, join.Statement.Select(GetField(join), join.Generate.Alias(Token)));
        }

        public virtual Predicate BuildPredicate(OpType op, bool polarity, object value, SelectStatement statement, AssetJoin join)
        {
            return InternalBuildPredicate(GetField(join), op, polarity, value);
        }

        public virtual Predicate BuildPredicate(OpType op, bool polarity, object value, SelectStatement select, FromClauseWrapper table,
            IDictionary map, AliasGenerator generate, Expression instigator, Expression momentslice, Expression assetIdentity)
        {
            return InternalBuildPredicate(table.Unwrapped[Column], op, polarity, value);
        }

        /// <summary>
        /// Compares the field with the value: a list of values means any of them, null means no
        /// value; false polarity negates the comparison.
        /// </summary>
        protected Predicate InternalBuildPredicate(Expression field, OpType op, bool polarity, object value)
        {
            Predicate predicate;
            if (value == null || value == DB.Null)
                predicate = Predicate.IsNull(field);
            else if (value is ICollection values && !(value is string))
                predicate = Predicate.In(field, Expression.List(values));
            else
            {
                var other = value as Expression ?? Expression.Infer(value is Oid oid ? oid.Key : value);
                switch (op)
                {
                    case OpType.Equal:
                    case OpType.In:
                        predicate = Predicate.Equal(field, other);
                        break;
                    case OpType.NotEqual:
                        predicate = Predicate.NotEqual(field, other);
                        break;
                    case OpType.Less:
                    case OpType.LessThan:
                        predicate = Predicate.LessThan(field, other);
                        break;
                    case OpType.LessThanOrEqual:
                        predicate = Predicate.LessOrEqual(field, other);
                        break;
                    case OpType.Greater:
                    case OpType.GreaterThan:
                        predicate = Predicate.GreaterThan(field, other);
                        break;
                    case OpType.GreaterThanOrEqual:
                        predicate = Predicate.GreaterOrEqual(field, other);
                        break;
                    default:
                        predicate = Predicate.GreaterThan(Expression.Function("strpos", Expression.Upper(field), Expression.Upper(other)), Expression.Zero());
                        break;
                }
            }
            return polarity ? predicate : Predicate.NotAnd(predicate);
        }

        protected void InequalityAndLikeNotSupported(OpType op)
        {
            if (op != OpType.Equal && op != OpType.In && op != OpType.Exists)
                throw new NotSupportedException(op + " is not supported on " + Token);
        }

        public virtual SubSelectBuilder CreateSubSelect(SelectBuilder builder, AttributeDefinition originator, bool preserveIdentity)
        {
            return builder.CreateSubSelect((AssetType)RelatedAssetType ?? AssetType, originator);
        }

        protected InsertStatement TrackedInsert(AssetUpdateBase update) => new InsertStatement(Table);

        protected UpdateStatement TrackedUpdate(AssetUpdateBase update) => new UpdateStatement(Table);

        protected virtual void InternalQueueAddValue(AssetUpdateBase update, object value)
        {
            throw new NotSupportedException(Token + " is not multi-valued");
        }

        protected virtual void InternalQueueRemoveValue(AssetUpdateBase update, object value)
        {
            throw new NotSupportedException(Token + " is not multi-valued");
        }

        public virtual SelectColumn Select(SelectStatement select, FromClauseWrapper table, IDictionary map, AliasGenerator generate,
            Expression instigator, Expression momentslice, Expression assetIdentity)
        {
            return select.Select(table.Unwrapped[Column]);
        }

        protected virtual void InternalSetFind(string searchText, SearchBuilder searchBuilder)
        {
            searchBuilder.SearchInTable(Table ?? AssetType.Token).WhereColumn(Column).ContainsIgnoringCase(searchText);
        }

        /// <summary>
        /// A change is tracked when the final value differs from the original.
        /// </summary>
        protected virtual Func<IBusinessRuleContext, Predicate> TrackAssetHistoryCheck()
        {
            return context => Predicate.NotEqual(context.Original(this), context.Final(this));
        }
    }
}
