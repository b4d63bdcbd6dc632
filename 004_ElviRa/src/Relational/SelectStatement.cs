using System;
using System.Collections.Generic;
using System.Data;

namespace ElviRa.Relational
{
	public enum Sort { Ascending, Descending }

	/// <summary>
	/// A selected expression; Index is its position in the select list and so in Result.
	/// </summary>
	public class SelectColumn
	{
		public readonly Expression Expression;
		public readonly string Alias;
		public readonly int Index;

		internal SelectColumn(Expression expression, string alias, int index)
		{
			Expression = expression;
			Alias = alias;
			Index = index;
		}
	}

	/// <summary>
	/// A query: sources with their joins, the select list, the where clause and the order. Once the
	/// batch has run, Result holds the rows. Several From calls give several sources side by side.
	/// </summary>
	public abstract class SelectStatement : Statement, Source
	{
		public readonly IList<FromClause> Sources = new List<FromClause>();
		public readonly IList<SelectColumn> Columns = new List<SelectColumn>();
		public readonly IList<OrderTerm> OrderTerms = new List<OrderTerm>();
		private readonly LogicPredicate _where = Predicate.And();

		protected SelectStatement() : base(StatementType.Select) {}

		SourceType Source.SourceType { get { return SourceType.Select; } }

		public DataTable Result { get; set; }

		public LogicPredicate WhereClause { get { return _where; } }

		public FromClause From(string tablename) { return From(new Table(tablename), null); }
		public FromClause From(string tablename, string alias) { return From(new Table(tablename), alias); }
		public FromClause From(Source source, string alias)
		{
			FromClause from = new FromClause(source, alias);
			Sources.Add(from);
			return from;
		}

		/// <summary>
		/// A field selected without an alias keeps its column name in Result.
		/// </summary>
		public SelectColumn Select(Expression expression)
		{
			FromClause.Field field = expression as FromClause.Field;
			return Select(expression, field != null ? field.ColumnName : null);
		}

		public SelectColumn Select(Expression expression, string alias)
		{
			SelectColumn column = new SelectColumn(expression, alias, Columns.Count);
			Columns.Add(column);
			return column;
		}

		/// <summary>
		/// Every predicate given is and-ed to the where clause; a null predicate adds nothing.
		/// </summary>
		public void Where(Predicate pred)
		{
			if (pred != null)
				_where.Terms.Add(pred);
		}

		public void WhereEqual(Expression left, Expression right) { Where(Predicate.Equal(left, right)); }

		public void OrderBy(Expression expression, Sort sort) { OrderTerms.Add(new OrderTerm(expression, sort)); }

		public class OrderTerm
		{
			public readonly Expression Expression;
			public readonly Sort Sort;

			internal OrderTerm(Expression expression, Sort sort)
			{
				Expression = expression;
				Sort = sort;
			}
		}
	}

	/// <summary>
	/// A select that may assign its values to batch variables instead of returning rows: each
	/// variable takes the value from the last row read, and keeps its value when no row matches.
	/// </summary>
	public class SimpleSelectStatement : SelectStatement
	{
		public readonly IList<KeyValuePair<Variable, Expression>> Assignments = new List<KeyValuePair<Variable, Expression>>();

		public SimpleSelectStatement() {}

		public SimpleSelectStatement(string tablename)
		{
			From(tablename);
		}

		public bool TopOne { get; set; }

		/// <summary>
		/// Rows of this select followed by the rows of the union, without duplicates.
		/// </summary>
		public SimpleSelectStatement Union { get; set; }

		/// <summary>
		/// A column of the first source.
		/// </summary>
		public FromClause.Field this[string columnname] { get { return Sources[0][columnname]; } }

		public void Assign(Variable variable, Expression value)
		{
			Assignments.Add(new KeyValuePair<Variable, Expression>(variable, value));
		}
	}

	/// <summary>
	/// A select that returns at most PageSize rows; zero means no limit.
	/// </summary>
	public class PagedSelectStatement : SelectStatement
	{
		public int PageSize { get; set; }
	}
}
