/*
 * Builds a two-statement query over one asset type: a paged selection statement finds the matching
 * rows, and a projection statement reads them back by joining a key set table that the selection
 * fills. The constructor first resolves the moment slice, which can add a statement that looks up
 * an audit ID for a UTC time. It then builds the selection's main asset join, and last the
 * projection's main join, which correlates to the key set through the selection key columns.
 * Replacing SelectionMain clears the key set and rebuilds the projection at the same batch
 * position. Before execution, a row-number column carries the selection's ordering into the
 * projection.
 */
namespace ElviRa.Meta {
    using System;
    using System.Collections;
    using System.Data;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using ElviRa.Relational;
    using Utility.Extensions;

    internal class DaddySelectBuilder : SelectBuilder {
        private readonly SelectStatement _selectionStatement;
        private SimpleSelectStatement _projectionStatement;
        private readonly WhereFilterTermGroup _filter;
        private AssetJoin _selectionMain;
        private AssetJoin _projectionMain;
        /// <summary>
        /// The key set table under the alias "_SELECTION" in the projection's FROM; every selection
        /// value the projection needs, such as key columns, audit ends and row numbers, is read
        /// through it.
        /// </summary>
        private FromClause _selectionCorrelation;

        public DaddySelectBuilder(AssetType assettype, object momentslice, Oid instigator, bool considerActivityStream = false) : base(new Hashtable(), new Batch(), AliasGenerator.Create(), Expression.Infer(instigator.Key)) {
            Map[nameof(Batch)] = Batch;
            _selectionStatement = new PagedSelectStatement();
            _filter = new WhereFilterTermGroup(_selectionStatement);

            // The slice is resolved once and passed to both the selection and the projection; for
            // a DateTime it also appends the lookup statement, so that statement comes ahead of
            // everything added to the batch afterwards.
            var momentsliceexpr = GetMomentSliceExpression(momentslice);
            Batch.Comment(assettype.Token + " Selection");
            CreateSelectionMainAssetJoin(assettype, momentsliceexpr, considerActivityStream);

            // The key set is read before the projection statement is created and added to the
            // batch.
            var keyset = KeySet;
            _projectionStatement = new SimpleSelectStatement();

            Batch.Comment(assettype.Token + " Projection");
            Batch.Statements.Add(_projectionStatement);

            CreateProjectionMainAssetJoin(keyset, assettype, momentsliceexpr, considerActivityStream);
        }

        /// <summary>
        /// A null slice means no moment was given, so the selection spans all history. It reads
        /// from AssetAuditWithNext, or from ActivityStreamAuditWithNext when the activity stream is
        /// considered, and joins the main asset table on that row's ID and AssetType. Otherwise the
        /// given slice is used and no moments table is joined.
        /// </summary>
        private void CreateSelectionMainAssetJoin(AssetType assettype, Expression momentsliceexpr, bool considerActivityStream) {
            bool fullhistorical = false;
            FromClause moments = null;
            if (momentsliceexpr == null) {
                moments = _selectionStatement.From(considerActivityStream ? "ActivityStreamAuditWithNext" : "AssetAuditWithNext", Generate.Alias("Moment"));
                LimitHistoricalByAssetType(moments, assettype);
                // Each history row's own AuditID becomes the slice, so every version is evaluated
                // at the audit it starts at; its range runs from AuditID to NextAuditID.
                momentsliceexpr = moments["AuditID"];

                fullhistorical = true;
            }

            // The identity lambda reads the SelectionMain property when it is called, so it
            // follows a join that later replaces this one through the setter.
            _selectionMain = new AssetJoin(assettype, _selectionStatement, moments, this, momentsliceexpr, () => SelectionMain.Identity) { IsFullHistorical = fullhistorical, ConsiderActivityStream = considerActivityStream };

            if (moments != null) {
                _selectionMain.BeginAudits = moments["AuditID"];
                _selectionMain.EndAuditsValueProvider = () => moments["NextAuditID"];
                _selectionMain.PromoteToInner();
                _selectionMain.MainTable.OnFieldEqual("ID", moments["ID"]);
                _selectionMain.MainTable.OnFieldEqual("AssetType", moments["AssetType"]);
            }
        }

        /// <summary>
        /// Has an effect only when Configuration.HistoricalAssetTypeLimiting is set; the history
        /// rows are then restricted to the concrete token expressions of the asset type.
        /// </summary>
        private static void LimitHistoricalByAssetType(FromClause moments, AssetType assettype) {
            if (Configuration.HistoricalAssetTypeLimiting) {
                moments.On(moments["AssetType"].Is(assettype.ConcreteTokenExpressions));
            }
        }

        // this method is called twice, once to construct the initial ProjectionMain AssetJoin, then later to rebuild it
        private void CreateProjectionMainAssetJoin(KeySet keyset, AssetType assettype, Expression momentsliceexpr, bool considerActivityStream) {
            // The first selection key column is matched to the asset table's ID below, and the
            // last one carries the moment through the key set.
            var searchkey = EnlistSelectionKey();
            _selectionCorrelation = _projectionStatement.From(keyset.Table, Generate.Alias("_SELECTION"));
            // Unless the slice is the Expression.Null() value, the projection's slice becomes the
            // key set column copied from the last selection key column, so each projected row is
            // read at the moment its selection row had.
            if (!ReferenceEquals(momentsliceexpr, Expression.Null())) {
                momentsliceexpr = _selectionCorrelation[keyset.EnlistKey(searchkey[searchkey.Count - 1])];
            }
            _projectionMain = new AssetJoin(assettype, _projectionStatement, _selectionCorrelation, this, momentsliceexpr, () => ProjectionMain.Identity, true) { AlreadySecure = true, ConsiderActivityStream = considerActivityStream};
            // For a full-historical selection, the projection's audit range starts at that moment
            // column and ends at the selection's AuditEnd, which is enlisted as a non-key key set
            // column; the cast requires AuditEnd to be a field.
            if (_selectionMain.IsFullHistorical) {
                _projectionMain.BeginAudits = momentsliceexpr;
                _projectionMain.EndAuditsValueProvider = () => _selectionCorrelation[keyset.EnlistKey((FromClause.Field)_selectionMain.AuditEnd)];
            }
            _projectionMain.PromoteToInner();
            // important from here on out the projectionmain and selectionmain are fundamentally based on different AssetAudits, so don't do this: selectionmain.ForgetJoinedAsset(projectionmain)
            assettype.EnlistAssetTable(_projectionMain).OnFieldEqual("ID", _selectionCorrelation[keyset.EnlistKey(searchkey[0])]);
        }

        public override SelectStatement SelectionStatement { get {
                return this._selectionStatement;
            }
        }

        public override SimpleSelectStatement ProjectionStatement { get {
                return this._projectionStatement;
            }
        }

        protected override WhereFilterTermGroup Filter { get {
                return this._filter;
            }
        }

        public override AssetJoin SelectionMain { get {
                return this._selectionMain;
            }
            // Order matters here. The new join takes over the joined assets of the old one, and
            // the old one forgets the new one. The selection key and the key set columns are
            // cleared. A fresh projection statement is put at the old one's batch index, which
            // keeps the batch order, and is then rebuilt from the new main's asset type and moment
            // slice. Activity stream handling is passed as false in every case.
            set {
                // main-only requires an entire-statement rebuild
                value.PromoteToInner();
                value.SaveJoinedAsset(_selectionMain);
                _selectionMain.ForgetJoinedAsset(value);
                _selectionMain = value;
                ResetSelectionKey();
                this.KeySet.Reset();
                var indexofprojection = Batch.Statements.IndexOf(_projectionStatement);
                Batch.Statements.RemoveAt(indexofprojection);
                Batch.Statements.Insert(indexofprojection, _projectionStatement = new SimpleSelectStatement());
                CreateProjectionMainAssetJoin(this.KeySet, _selectionMain.AssetType, _selectionMain.MomentSlice, false);
            }
        }

        public override AssetJoin ProjectionMain { get {
                return this._projectionMain;
            }
        }

        /// <summary>
        /// Maps the caller's moment to an expression. Null returns null, meaning full history.
        /// DB.Null becomes SQL NULL. An int is taken as a literal audit ID. Any other type throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private Expression GetMomentSliceExpression(object momentslice) {
            if (momentslice == null) {
                return null;
            } else if (momentslice == DB.Null) {
                return Expression.Null();
            } else if (momentslice is int moment) {
                return Expression.Literal(moment, DbType.Int32);
            } else if (momentslice is DateTime time) {
                time.MustBeUtc("datetime");
                var assignvar = Batch.InputParameter(Generate.Alias("Moment"), DbType.Int32, int.MaxValue);
                var min = new SimpleSelectStatement { TopOne = true };
                var min_audit = min.From("Audit", Generate.Alias("Audit"));
                min.Where(Predicate.LessOrEqual(min_audit["ChangeDateUTC"], Expression.Literal(time, DbType.DateTime)));
                min.Assign(assignvar, min_audit["ID"]);
                min.OrderBy(min_audit["ChangeDateUTC"], Sort.Descending);
                Batch.Comment("Moment Slice");
                Batch.Statements.Add(min);
                return assignvar;
            } else {
                throw new ArgumentOutOfRangeException(nameof(momentslice), $"unsupported type {momentslice.GetType()}");
            }
        }

        /// <summary>
        /// Only when the selection has ORDER BY terms: a row-number column is added to the key set,
        /// and the projection is sorted ascending by it, so projected rows follow the selection's
        /// order.
        /// </summary>
        protected override void PreExecute() {
            if (_selectionStatement.OrderTerms.Any()) {
                var rownum_col = KeySet.CreateRowNumber();
                var rownum_field = _selectionCorrelation[rownum_col.Name];
                _projectionStatement.OrderBy(rownum_field, Sort.Ascending);
            }
        }
    }
}
