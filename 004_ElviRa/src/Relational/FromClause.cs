using System;
using System.Collections.Generic;

namespace ElviRa.Relational
{
	/// <summary>
	/// One source of a statement with the sources joined to it. The conditions given to On filter
	/// the rows of this source; on a join they form its ON clause.
	/// </summary>
	public class FromClause
	{
		public readonly Source Source;
		public readonly IList<Predicate> Conditions = new List<Predicate>();
		public readonly IList<JoinClause> Joins = new List<JoinClause>();
		private readonly string _alias;

		internal FromClause(Source source, string alias)
		{
			Source = source;
			_alias = alias;
		}

		/// <summary>
		/// Without an alias given, a table is known by its own name.
		/// </summary>
		public string Alias { get { return _alias ?? TableName; } }

		public string TableName { get { return Source is Table ? ((Table)Source).Name : _alias; } }

		public Field this[string columnname] { get { return new Field(this, columnname); } }

		public void On(Predicate pred) { Conditions.Add(pred); }
		public void OnFieldEqual(string columnname, Expression value) { On(Predicate.Equal(this[columnname], value)); }

		public JoinClause Join(string tablename) { return AddJoin(new Table(tablename), null, true); }
		public JoinClause Join(Source source, string alias) { return AddJoin(source, alias, true); }
		public JoinClause InnerJoin(string tablename, string alias) { return AddJoin(new Table(tablename), alias, true); }
		public JoinClause LeftJoin(string tablename) { return AddJoin(new Table(tablename), null, false); }
		public JoinClause LeftJoin(string tablename, string alias) { return AddJoin(new Table(tablename), alias, false); }

		private JoinClause AddJoin(Source source, string alias, bool inner)
		{
			JoinClause join = new JoinClause(this, source, alias, inner);
			Joins.Add(join);
			return join;
		}

		/// <summary>
		/// Makes the given join, wherever it hangs below this clause, an inner join.
		/// </summary>
		public void PromoteToInner(FromClause table)
		{
			JoinClause join = table as JoinClause;
			if (join != null)
				join.PromoteToInner();
		}

		public override string ToString() { return Alias; }

		public class Field : Expression
		{
			public readonly FromClause From;
			public readonly string ColumnName;

			internal Field(FromClause from, string columnname) : base(ExpressionType.Field)
			{
				From = from;
				ColumnName = columnname;
			}

			public override string ToString() { return From.Alias + "." + ColumnName; }
		}
	}

	public class JoinClause : FromClause
	{
		public readonly FromClause Parent;

		internal JoinClause(FromClause parent, Source source, string alias, bool inner) : base(source, alias)
		{
			Parent = parent;
			IsInner = inner;
		}

		public bool IsInner { get; private set; }

		public void PromoteToInner() { IsInner = true; }

		/// <summary>
		/// Joins on this source's column equal to the column of the source it is joined to.
		/// </summary>
		public void OnFieldsEqual(string columnname, string parentcolumnname) { On(Predicate.Equal(this[columnname], Parent[parentcolumnname])); }
	}
}
