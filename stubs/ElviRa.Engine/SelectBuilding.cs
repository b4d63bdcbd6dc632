// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the base
// classes of the statement builders that ElviRa's own select builders, filter terms and definition
// kinds derive from. The stand-in's services answer queries from memory and never run them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElviRa.Relational;

namespace ElviRa.Meta
{
    internal abstract class SelectBuilder
    {
        private readonly List<SelectedAttribute> _selected = new List<SelectedAttribute>();
        private KeySet _keyset;
        private RecordKey _selectionKey;

        protected SelectBuilder(IDictionary map, Batch batch, AliasGenerator generate, Expression instigator)
        {
            Map = map;
            Batch = batch;
            Generate = generate;
            Instigator = instigator;
        }

        public IDictionary Map { get; }
        public Batch Batch { get; }
        public AliasGenerator Generate { get; }
        public Expression Instigator { get; }

        public abstract SelectStatement SelectionStatement { get; }
        public abstract SimpleSelectStatement ProjectionStatement { get; }
        protected abstract WhereFilterTermGroup Filter { get; }
        public abstract AssetJoin SelectionMain { get; set; }
        public virtual AssetJoin ProjectionMain => SelectionMain;
        public virtual FromClause Correlation => null;

        /// <summary>
        /// Where the selection writes its keys for the projection; made on first use.
        /// </summary>
        public KeySet KeySet => _keyset ?? (_keyset = KeySet.Create(SelectionStatement, Batch, Generate));

        public DataRelation DataRelation { get; protected set; }

        public void AddSelectedAttribute(SelectedAttribute attribute) => _selected.Add(attribute);

        /// <summary>
        /// A correlated select of related assets, reading its parents' keys from the key set.
        /// </summary>
        public SubSelectBuilder CreateSubSelect(AssetType assettype, AttributeDefinition relation)
        {
            var statement = new SimpleSelectStatement();
            Batch.Statements.Add(statement);
            var correlation = statement.From(KeySet.Table, Generate.Alias("_CORRELATION"));
            return new SubSelectBuilder(assettype, relation, statement, GetPrimaryKey(), correlation, Batch, Map, Generate,
                Instigator, ProjectionMain.MomentSlice, null);
        }

        public RecordKey EnlistSelectionKey() => _selectionKey ?? (_selectionKey = GetSelectionKey());

        public void ResetSelectionKey() => _selectionKey = null;

        protected virtual RecordKey GetPrimaryKey() => new RecordKey(GetKeyColumns(ProjectionMain));

        protected virtual RecordKey GetSelectionKey() => new RecordKey(GetKeyColumns(SelectionMain));

        /// <summary>
        /// The asset's ID, then the audit its row stands for.
        /// </summary>
        protected SelectColumn[] GetKeyColumns(AssetJoin join)
        {
            return new[]
            {
                join.Statement.Select(join.MainTable["ID"], Generate.Alias("ID")),
                join.Statement.Select(join.MomentSlice ?? join.MainTable["AuditBegin"], Generate.Alias("Moment"))
            };
        }

        public string TranslateKey(FromClause.Field field) => KeySet.EnlistKey(field);

        protected virtual void PreExecute()
        {
        }

        protected virtual void Referencing(DataSet ds, DataColumn[] parentkey)
        {
        }
    }

    /// <summary>
    /// The table of one asset type in a statement, with the moment it is read at.
    /// </summary>
    internal class AssetJoin
    {
        private readonly SelectBuilder _builder;
        private readonly Func<Expression> _getIdentity;

        public AssetJoin(AssetType assettype, SelectStatement statement, FromClause correlation, SelectBuilder builder, Expression momentslice, Func<Expression> getIdentity)
            : this(assettype, statement, correlation, builder, momentslice, getIdentity, false)
        {
        }

        public AssetJoin(AssetType assettype, SelectStatement statement, FromClause.Field groupkey, SelectBuilder builder, Expression momentslice, Func<Expression> getIdentity)
            : this(assettype, statement, groupkey.From, builder, momentslice, getIdentity, false)
        {
            MainTable.OnFieldEqual("ID", groupkey);
        }

        /// <param name="projection">True for the join a projection reads its details through; the stand-in builds both alike.</param>
        public AssetJoin(AssetType assettype, SelectStatement statement, FromClause correlation, SelectBuilder builder, Expression momentslice, Func<Expression> getIdentity, bool projection)
        {
            AssetType = assettype;
            Statement = statement;
            _builder = builder;
            MomentSlice = momentslice;
            _getIdentity = getIdentity;
            MainTable = correlation == null
                ? statement.From(assettype.Token, builder.Generate.Alias(assettype.Token))
                : correlation.LeftJoin(assettype.Token, builder.Generate.Alias(assettype.Token));
        }

        public AssetType AssetType { get; }
        public SelectStatement Statement { get; }
        public FromClause MainTable { get; }
        public AliasGenerator Generate => _builder.Generate;
        public Expression MomentSlice { get; }
        public Expression JoinMomentSlice => MomentSlice;
        public Expression Identity => _getIdentity();
        public bool IsFullHistorical { get; set; }
        public bool ConsiderActivityStream { get; set; }
        public bool AlreadySecure { get; set; }
        public Expression BeginAudits { get; set; }
        public Func<Expression> EndAuditsValueProvider { get; set; }

        /// <summary>
        /// Where a row's validity ends: the provider's audit, or the table's own AuditEnd.
        /// </summary>
        public Expression AuditEnd => EndAuditsValueProvider != null ? EndAuditsValueProvider() : MainTable["AuditEnd"];

        /// <summary>
        /// Tables already joined to this one, by the definition that joined them.
        /// </summary>
        internal IDictionary<string, FromClause> Joined { get; } = new Dictionary<string, FromClause>();

        public void PromoteToInner()
        {
            (MainTable as JoinClause)?.PromoteToInner();
        }

        public void SaveJoinedAsset(AssetJoin other)
        {
            foreach (var joined in other.Joined.Where(entry => !Joined.ContainsKey(entry.Key)))
                Joined.Add(joined.Key, joined.Value);
        }

        public void ForgetJoinedAsset(AssetJoin other)
        {
            foreach (var key in other.Joined.Keys.ToList())
                Joined.Remove(key);
        }
    }

    internal abstract class SelectedAttribute
    {
        protected SelectedAttribute(AttributeDefinition definition)
        {
            Definition = definition;
        }

        public AttributeDefinition Definition { get; }
    }

    internal class SimpleSelectedAttribute : SelectedAttribute
    {
        public SimpleSelectedAttribute(AttributeDefinition definition, SelectColumn column) : base(definition)
        {
            Column = column;
        }

        public SelectColumn Column { get; }
    }

    internal interface IFilter
    {
        IFilter And { get; }
        IFilter Or { get; }
        void Attribute(OpType op, bool polarity, IAttributeDefinition attribdef, object value);
        void Attribute(OpType op, bool polarity, IAttributeDefinition attribdef, IList values, IList parameters);
    }

    internal abstract class FilterTerm
    {
        public abstract FilterTerm Clone();

        public virtual bool UsesAssetIdentity => false;

        public virtual bool ReversesPolarity(IDictionary context) => false;

        public abstract Predicate BuildPredicate(SelectBuilder builder);

        public abstract Predicate BuildPredicate(SelectStatement select, FromClauseWrapper relatedtable, IDictionary map,
            AliasGenerator generate, Expression instigator, Expression momentslice, Expression assetIdentity);
    }

    internal class FilterTermCollection : List<FilterTerm>
    {
    }

    /// <summary>
    /// A comparison of one attribute with a value; the builder's map is the filter context.
    /// </summary>
    internal class AttributeFilterTerm : FilterTerm
    {
        private readonly OpType _op;
        private readonly bool _polarity;
        protected object _value;

        public AttributeFilterTerm(OpType op, bool polarity, AttributeDefinition attribdef, object value)
        {
            _op = op;
            _polarity = polarity;
            Definition = attribdef;
            _value = value;
        }

        protected AttributeFilterTerm(AttributeFilterTerm original)
            : this(original._op, original._polarity, original.Definition, original._value)
        {
        }

        public AttributeDefinition Definition { get; }

        public override FilterTerm Clone() => new AttributeFilterTerm(this);

        protected virtual object GetValue(IDictionary context, Expression assetIdentity) => _value;

        protected virtual bool ShouldApplyFilter(object value) => true;

        public override Predicate BuildPredicate(SelectBuilder builder)
        {
            var value = GetValue(builder.Map, builder.SelectionMain.Identity);
            if (!ShouldApplyFilter(value))
                return null;
            return Definition.BuildPredicate(_op, _polarity ^ ReversesPolarity(builder.Map), value, builder.SelectionStatement, builder.SelectionMain);
        }

        public override Predicate BuildPredicate(SelectStatement select, FromClauseWrapper relatedtable, IDictionary map,
            AliasGenerator generate, Expression instigator, Expression momentslice, Expression assetIdentity)
        {
            var value = GetValue(map, assetIdentity);
            if (!ShouldApplyFilter(value))
                return null;
            return Definition.BuildPredicate(_op, _polarity ^ ReversesPolarity(map), value, select, relatedtable, map, generate, instigator, momentslice, assetIdentity);
        }
    }

    /// <summary>
    /// The values and statements one asset's save collects.
    /// </summary>
    internal class AssetUpdateBase
    {
        private readonly Batch _batch;
        private readonly Dictionary<AttributeDefinition, ListExpression> _added = new Dictionary<AttributeDefinition, ListExpression>();
        private readonly Dictionary<AttributeDefinition, ListExpression> _removed = new Dictionary<AttributeDefinition, ListExpression>();

        public AssetUpdateBase(Batch batch, AliasGenerator generate, Expression id, Expression audit)
        {
            _batch = batch;
            Generate = generate;
            ID = id;
            Audit = audit;
        }

        public Expression ID { get; }
        public Expression Audit { get; }
        public AliasGenerator Generate { get; }
        public IDictionary Map { get; } = new Hashtable();

        public ListExpression Added(AttributeDefinition definition) => ListOf(_added, definition);

        public ListExpression Removed(AttributeDefinition definition) => ListOf(_removed, definition);

        private static ListExpression ListOf(Dictionary<AttributeDefinition, ListExpression> lists, AttributeDefinition definition)
        {
            if (!lists.TryGetValue(definition, out var list))
                lists.Add(definition, list = Expression.List());
            return list;
        }

        public void AddMultiMultiUpdate(Statement statement) => _batch.Statements.Add(statement);
    }

    /// <summary>
    /// The original and new value expressions of one field in an update.
    /// </summary>
    internal class FieldUpdate
    {
        private Expression _oldvalue;

        public FieldUpdate(string token)
        {
            Token = token;
        }

        public string Token { get; }
        public Expression NewValue { get; set; }
        public bool HasNewValue => NewValue != null;
        public bool HasOldValue => _oldvalue != null;

        public Expression OldValue
        {
            get => _oldvalue;
            set => _oldvalue = value;
        }
    }

    internal interface IBusinessRuleContext
    {
        AliasGenerator Generate { get; }
        Expression Original(AttributeDefinition definition);
        Expression Final(AttributeDefinition definition);
    }

    /// <summary>
    /// Builds the select of the keys whose text matches a search, one condition at a time.
    /// </summary>
    internal class SearchBuilder
    {
        private readonly AliasGenerator _generate;
        private FromClause _table;

        public SearchBuilder(AliasGenerator generate)
        {
            _generate = generate;
        }

        public SimpleSelectStatement Statement { get; } = new SimpleSelectStatement();

        public SearchBuilder SearchInTable(string table)
        {
            _table = Statement.From(table, _generate.Alias("Search"));
            return this;
        }

        public Condition WhereColumn(string column) => new Condition(this, _table[column]);

        public Condition AndColumn(string column) => WhereColumn(column);

        internal class Condition
        {
            private readonly SearchBuilder _builder;
            private readonly FromClause.Field _field;

            public Condition(SearchBuilder builder, FromClause.Field field)
            {
                _builder = builder;
                _field = field;
            }

            public SearchBuilder ContainsIgnoringCase(string text) =>
                Where(Predicate.GreaterThan(Expression.Function("strpos", Expression.Upper(_field), Expression.Upper(text)), Expression.Zero()));

            public SearchBuilder IsEqualTo(Expression value) => Where(Predicate.Equal(_field, value));

            public SearchBuilder IsNull() => Where(Predicate.IsNull(_field));

            private SearchBuilder Where(Predicate predicate)
            {
                _builder.Statement.Where(predicate);
                return _builder;
            }
        }
    }

    internal partial class AssetType
    {
        /// <summary>
        /// The tokens of the concrete types that are this type.
        /// </summary>
        public ListExpression ConcreteTokenExpressions => Expression.List(ConcreteAssetTypes.Select(type => (Expression)Expression.Literal(type.Token, DbType.String)).ToArray());

        /// <summary>
        /// The table the join reads this type's assets from.
        /// </summary>
        public FromClause EnlistAssetTable(AssetJoin join) => join.MainTable;
    }
}
