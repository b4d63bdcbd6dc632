using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace ElviRa.Relational
{
	public enum StatementType { Collection, Select, Insert, Update, Delete, Procedure, If, Throw }

	/// <summary>
	/// Base of every statement a Batch runs; the data store renders each kind to SQL text.
	/// </summary>
	public abstract class Statement
	{
		public readonly StatementType Type;

		protected Statement(StatementType type)
		{
			Type = type;
		}
	}

	public interface IStatementWithWhereClause
	{
		void Where(Predicate pred);
	}

	/// <summary>
	/// Statements run in the order they were added; a collection may hold other collections.
	/// </summary>
	public class StatementCollection : Statement, IEnumerable<Statement>
	{
		private readonly List<Statement> _statements = new List<Statement>();

		public StatementCollection() : base(StatementType.Collection) {}

		public void Add(Statement statement) { _statements.Add(statement); }
		public int IndexOf(Statement statement) { return _statements.IndexOf(statement); }
		public void Insert(int index, Statement statement) { _statements.Insert(index, statement); }
		public void RemoveAt(int index) { _statements.RemoveAt(index); }

		public IEnumerator<Statement> GetEnumerator() { return _statements.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	/// <summary>
	/// A unit of work sent to the data store in one transaction: its statements, the variables
	/// they share, and the temporary tables they fill. Output variables hold DB.Null until a
	/// statement assigns them.
	/// </summary>
	public class Batch
	{
		public Batch()
		{
			Statements = new StatementCollection();
			TempTables = new List<Table>();
		}

		public StatementCollection Statements { get; private set; }
		public IList<Table> TempTables { get; private set; }

		public Variable InputParameter(string name, DbType dbtype, object value) { return new Variable(name, dbtype, value, null); }
		public Variable OutputParameter(string name, DbType dbtype) { return new Variable(name, dbtype, DBNull.Value, null); }
		public Variable Variable(string name, DbType dbtype) { return new Variable(name, dbtype, DBNull.Value, null); }
		/// <summary>
		/// The initial expression is evaluated where the variable is used, so it sees the values
		/// that earlier statements assigned.
		/// </summary>
		public Variable Variable(string name, DbType dbtype, Expression initial) { return new Variable(name, dbtype, DBNull.Value, initial); }

		public static void Comment(string text)
		{
			System.Diagnostics.Debug.WriteLine(text, "Batch");
		}
	}

	public class Variable : Expression
	{
		public readonly string Name;
		private readonly DbType _dbtype;
		public readonly Expression Initial;

		internal Variable(string name, DbType dbtype, object value, Expression initial) : base(ExpressionType.Variable)
		{
			Name = name;
			_dbtype = dbtype;
			Value = value;
			Initial = initial;
		}

		public override DbType DbType { get { return _dbtype; } }
		public object Value { get; set; }
		public bool IsAssigned { get; set; }

		public override string ToString() { return "@" + Name; }
	}
}
