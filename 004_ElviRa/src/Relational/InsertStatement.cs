/*
 * Builds an insert statement: the constructors fill in a target, an optional source query, an
 * optional identity-capture variable and an output clause, and Insert then collects column/value
 * pairs. From and Where forward to the source query. When none was given, they first create an
 * empty SimpleSelectStatement and keep it in FromSelect, so FromSelect is non-null after the first
 * such call.
 */
using System;

namespace ElviRa.Relational
{
	public class InsertStatement : Statement, IStatementWithWhereClause
	{
		public readonly Target Target;
		public readonly InsertColumnCollection InsertColumns;
		public readonly Variable CaptureIdentity;
		public readonly OutputClause OutputClause;

		public InsertStatement(string tablename) : this(null,new Table(tablename),null, null) {}
		public InsertStatement(string tablename, Variable captureidentity) : this(null,new Table(tablename),captureidentity, null) {}
		public InsertStatement(Target target) : this(null,target,null, null) {}
		public InsertStatement(Target target, Variable captureidentity) : this(null,target,captureidentity, null) {}
		public InsertStatement(SelectStatement source, Target target) : this(source,target,null, null) {}
		public InsertStatement(SelectStatement source, Target target, Target outputTarget) : this(source, target, null, outputTarget) { }
		public InsertStatement(string tablename, Target outputTarget) : this(null, new Table(tablename), null, outputTarget) { }
		/// <summary>
		/// Every public constructor chains here. An OutputClause is created only for a non-null
		/// outputTarget, so OutputClause stays null otherwise.
		/// </summary>
		private InsertStatement(SelectStatement source, Target target, Variable captureidentity, Target outputTarget) : base(StatementType.Insert)
		{
			this.Target = target;
			InsertColumns = new InsertColumnCollection();
			CaptureIdentity = captureidentity;
			FromSelect = source;
			if (outputTarget != null) { OutputClause = new OutputClause(outputTarget); }
		}

		public SelectStatement FromSelect {get; private set;}
		/// <summary>
		/// Creates the source query on first use and stores it, so later From and Where calls add
		/// to that same SimpleSelectStatement.
		/// </summary>
		protected SelectStatement SafeFromSelect {get {return FromSelect ?? (FromSelect=new SimpleSelectStatement());}}

		/// <summary>
		/// Returns the new column so callers can keep working with it. Repeated column names are
		/// added as separate entries.
		/// </summary>
		public InsertColumn Insert(string columnname, Expression value) {InsertColumn coldef = new InsertColumn(columnname, value); InsertColumns.Add(coldef); return coldef;}
		public FromClause From(string tablename) {return SafeFromSelect.From(tablename);}
		public FromClause From(string tablename, string alias) {return SafeFromSelect.From(tablename, alias);}
		public FromClause From(Source source, string alias) { return SafeFromSelect.From(source, alias); }
		/// <summary>
		/// Fulfils the where-clause contract by adding the predicate to the source query's Where,
		/// which may first create that query.
		/// </summary>
		public void Where(Predicate pred) {SafeFromSelect.Where(pred);}
	}
}
