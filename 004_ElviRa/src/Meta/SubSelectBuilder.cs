/*
 * Builds a correlated subselect for a related attribute. One statement serves as both selection
 * and projection, the correlation source comes from the outer query, and keys are prefixed by the
 * parent's foreign key columns. With a moment slice the main join reads that slice. Without one,
 * AssetAuditWithNext is joined onto the correlation so every historical version is read. Result
 * rows are linked to the parent's DataSet through a DataRelation from the parent key to the
 * foreign key columns.
 */
namespace ElviRa.Meta {
    using System;
    using System.Collections;
    using System.Data;
    using ElviRa.Relational;

    internal class SubSelectBuilder : SelectBuilder {
        private readonly SimpleSelectStatement _selectStatement;
        private readonly WhereFilterTermGroup _filter;
        private readonly RecordKey _foreignkey;
        private readonly FromClause _correlation;
        private AssetJoin _selectionMain;
        public readonly AttributeDefinition RelationAttribute;

        public SubSelectBuilder(AssetType assettype, AttributeDefinition relationattribute, SimpleSelectStatement statement, RecordKey foreignkey, FromClause correlation, Batch batch, IDictionary map, AliasGenerator generate, Expression instigator, Expression momentslice, Func<Expression> getIdentity) : base(map, batch, generate, instigator) {
            _selectStatement = statement;
            _filter = new WhereFilterTermGroup(_selectStatement);
            RelationAttribute = relationattribute;
            _foreignkey = foreignkey;
            _correlation = correlation;
            // Without a caller-supplied identity, the lambda reads SelectionMain when it is
            // called.
            CreateSelectionMainAssetJoin(assettype, momentslice, getIdentity ?? (() => SelectionMain.Identity));
        }

        private void CreateSelectionMainAssetJoin(AssetType assettype, Expression momentslice, Func<Expression> getIdentity) {
            if (momentslice != null) {
                CreateSingleSliceSelectionMainAssetJoin(assettype, momentslice, getIdentity);
            } else {
                CreateHistoricalSelectionMainAssetJoin(assettype, getIdentity);
            }
        }

        private void CreateSingleSliceSelectionMainAssetJoin(AssetType assettype, Expression momentslice, Func<Expression> getIdentity) {
            _selectionMain = new AssetJoin(assettype, _selectStatement, _correlation, this, momentslice, getIdentity);
            _selectionMain.PromoteToInner();
            _selectionMain.MainTable.On(Predicate.True());
        }

        private void CreateHistoricalSelectionMainAssetJoin(AssetType assettype, Func<Expression> getIdentity) {
            // The history rows are inner-joined onto the correlation with an always-true
            // condition; they are tied to the asset only by the ID and AssetType equalities added
            // to the main table below.
            var moments = _correlation.InnerJoin("AssetAuditWithNext", Generate.Alias("Moment"));
            moments.On(Predicate.True());
            var audit = moments["AuditID"];
            _selectionMain = new AssetJoin(assettype, _selectStatement, moments, this, audit, getIdentity) { IsFullHistorical = true };
            _selectionMain.PromoteToInner();
            _selectionMain.BeginAudits = moments["AuditID"];
            _selectionMain.EndAuditsValueProvider = () => moments["NextAuditID"];
            _selectionMain.MainTable.OnFieldEqual("ID", moments["ID"]);
            _selectionMain.MainTable.OnFieldEqual("AssetType", moments["AssetType"]);
        }

        public override SelectStatement SelectionStatement { get {
                return this._selectStatement;
            }
        }

        public override SimpleSelectStatement ProjectionStatement { get {
                return this._selectStatement;
            }
        }

        protected override WhereFilterTermGroup Filter { get {
                return this._filter;
            }
        }

        public override FromClause Correlation { get {
                return this._correlation;
            }
        }

        public override AssetJoin SelectionMain { get {
                return this._selectionMain;
            }
            // Unlike the two-statement builder, nothing is rebuilt here, because the one statement
            // serves as both selection and projection.
            set {
                value.PromoteToInner();
                value.SaveJoinedAsset(_selectionMain);
                _selectionMain.ForgetJoinedAsset(value);
                _selectionMain = value;
            }
        }

        /// <summary>
        /// The parent's foreign key columns come first; a one-column foreign key plus the main
        /// join's key columns gives a key one column longer than the main's own.
        /// </summary>
        protected override RecordKey GetPrimaryKey() {
            return new RecordKey(_foreignkey, GetKeyColumns(ProjectionMain));
        }

        protected override RecordKey GetSelectionKey() {
            return new RecordKey(_foreignkey, GetKeyColumns(SelectionMain));
        }

        public DataColumn[] ForeignKeyDataColumns { get {
                return _foreignkey.RelationKey(_selectStatement.Result);
            }
        }

        /// <summary>
        /// The relation maps the parent key to the foreign key columns of this statement's result;
        /// DataRelationCollection.Add throws if their counts or types differ.
        /// </summary>
        protected override void Referencing(DataSet ds, DataColumn[] parentkey) {
            DataRelation = ds.Relations.Add(parentkey, ForeignKeyDataColumns);
        }
    }
}
