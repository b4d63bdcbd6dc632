/*
 * Builds on a caller-supplied statement that serves as both the selection and the projection, and
 * shares the caller's map, batch, alias generator and instigator expression. The main asset join
 * is built from the group key field and the given moment slice. SelectionMain cannot be replaced;
 * its setter throws NotSupportedException.
 */
namespace ElviRa.Meta {
    using System;
    using System.Collections;
    using System.Diagnostics.CodeAnalysis;
    using ElviRa.Relational;

    internal class GroupSelectBuilder : SelectBuilder {
        private readonly SimpleSelectStatement _selectStatement;
        private readonly WhereFilterTermGroup _filter;
        private readonly AssetJoin _selectionMain;

        public GroupSelectBuilder(AssetType assettype, AttributeDefinition relationattribute, SimpleSelectStatement statement, FromClause.Field groupkey, Batch batch, IDictionary map, AliasGenerator generate, Expression instigator, Expression momentslice) : base (map, batch, generate, instigator) {
            _selectStatement = statement;
            _filter = new WhereFilterTermGroup(_selectStatement);
            // The group key field is passed as the join's source, and the identity is read through
            // SelectionMain each time the lambda runs.
            _selectionMain = new AssetJoin(assettype, statement, groupkey, this, momentslice, () => this.SelectionMain.Identity);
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

        public override AssetJoin SelectionMain { get {
                return this._selectionMain;
            }
            set {
                throw new NotSupportedException();
            }
        }
    }
}
