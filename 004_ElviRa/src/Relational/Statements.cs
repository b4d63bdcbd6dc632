using System;
using System.Collections.Generic;

namespace ElviRa.Relational
{
	public class InsertColumn
	{
		public readonly string ColumnName;
		public readonly Expression Value;

		public InsertColumn(string columnname, Expression value)
		{
			ColumnName = columnname;
			Value = value;
		}
	}

	public class InsertColumnCollection : List<InsertColumn> {}

	/// <summary>
	/// Copies the inserted rows into another target.
	/// </summary>
	public class OutputClause
	{
		public readonly Target Target;

		public OutputClause(Target target)
		{
			Target = target;
		}
	}

	/// <summary>
	/// Sets columns of the rows of one table that meet every where condition; sources given to From
	/// can be read in the values and conditions.
	/// </summary>
	public class UpdateStatement : Statement, IStatementWithWhereClause
	{
		public readonly Table Target;
		public readonly IList<InsertColumn> Assignments = new List<InsertColumn>();
		public readonly IList<FromClause> Sources = new List<FromClause>();
		public readonly LogicPredicate WhereClause = Predicate.And();

		public UpdateStatement(string tablename) : base(StatementType.Update)
		{
			Target = new Table(tablename);
		}

		public void Update(string columnname, Expression value) { Assignments.Add(new InsertColumn(columnname, value)); }

		public FromClause From(Source source, string alias)
		{
			FromClause from = new FromClause(source, alias);
			Sources.Add(from);
			return from;
		}

		public void Where(Predicate pred) { WhereClause.Terms.Add(pred); }
		public void WhereFieldEqual(string columnname, Expression value) { Where(Predicate.Equal(new FieldReferenceExpression(Target.Name, columnname), value)); }
		public void WhereFieldIsNull(string columnname) { Where(Predicate.IsNull(new FieldReferenceExpression(Target.Name, columnname))); }
	}

	public class DeleteStatement : Statement, IStatementWithWhereClause
	{
		public readonly Table Target;
		public readonly LogicPredicate WhereClause = Predicate.And();

		public DeleteStatement(string tablename) : base(StatementType.Delete)
		{
			Target = new Table(tablename);
		}

		public void Where(Predicate pred) { WhereClause.Terms.Add(pred); }
		public void WhereFieldEqual(string columnname, Expression value) { Where(Predicate.Equal(new FieldReferenceExpression(Target.Name, columnname), value)); }
	}

	/// <summary>
	/// Calls a stored procedure; its output parameters are assigned to the given variables in order.
	/// </summary>
	public class ProcedureStatement : Statement
	{
		public readonly string Name;
		public readonly IList<Expression> Parameters = new List<Expression>();
		public readonly IList<Variable> OutputParameters = new List<Variable>();

		public ProcedureStatement(string name) : base(StatementType.Procedure)
		{
			Name = name;
		}

		public ProcedureStatement Parameter(Expression value)
		{
			Parameters.Add(value);
			return this;
		}

		public ProcedureStatement OutputParameter(Variable variable)
		{
			OutputParameters.Add(variable);
			return this;
		}

		/// <summary>
		/// The procedure's return code is not checked. The procedures are functions here, which
		/// have none: a failing one raises an error.
		/// </summary>
		public ProcedureStatement NoErrorChecking()
		{
			return this;
		}
	}

	/// <summary>
	/// Runs its statements only when the condition holds when it is reached.
	/// </summary>
	public class IfStatement : Statement
	{
		public readonly Predicate Condition;
		public readonly StatementCollection Statements = new StatementCollection();

		public IfStatement(Predicate condition) : base(StatementType.If)
		{
			Condition = condition;
		}

		public IfStatement(Predicate condition, Statement then) : this(condition)
		{
			Then(then);
		}

		public IfStatement Then(Statement then)
		{
			Statements.Add(then);
			return this;
		}
	}

	/// <summary>
	/// Ends the batch with an error carrying the message; the batch's changes are rolled back.
	/// </summary>
	public class ThrowStatement : Statement
	{
		public readonly string Message;

		public ThrowStatement(string message) : base(StatementType.Throw)
		{
			Message = message;
		}
	}
}
