/*
 * Turns statement, predicate and expression trees into PostgreSQL text. The public methods each
 * render one kind of statement, and all of them recurse through the two Render overloads, which
 * call each other for nested conditions and values. Two kinds of state build up across every call
 * on one instance. Parameters grows by one entry per placeholder, so @pN always means entry N. The
 * alias maps fix one name per FromClause the first time it is met. A fresh renderer therefore
 * starts at @p0 with no alias taken, and its Parameters must be bound in list order after the text
 * is built.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;

namespace ElviRa.Relational
{
	/// <summary>
	/// Renders one statement to PostgreSQL text. Every value - literals, variables, the row count -
	/// becomes a parameter (@p0, @p1…) listed in Parameters; only small numbers marked not to be
	/// parameterized are written inline. Names are quoted, so they keep their case. Flags are
	/// integers 0 and 1, as the statements compare them with numbers, and a predicate used as a
	/// value becomes 1 or 0.
	/// </summary>
	public class PostgreSqlRenderer
	{
		public readonly List<KeyValuePair<object, DbType>> Parameters = new List<KeyValuePair<object, DbType>>();
		/// <summary>
		/// Keyed by the clause instance, so a field rendered before its source reaches FROM still
		/// gets the same name.
		/// </summary>
		private readonly Dictionary<FromClause, string> _aliases = new Dictionary<FromClause, string>();
		/// <summary>
		/// Compared without case, so Asset and asset clash and are numbered apart, even though
		/// Quote keeps their case.
		/// </summary>
		private readonly HashSet<string> _usedAliases = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		private readonly int _rowcount;

		/// <summary>
		/// rowcount is the count of rows the previous statement of the batch read or changed.
		/// </summary>
		public PostgreSqlRenderer(int rowcount)
		{
			_rowcount = rowcount;
		}

		/// <summary>
		/// Wraps a single name in double quotes and doubles any quote inside it, so a"b becomes
		/// "a""b". Dots are not treated as separators here.
		/// </summary>
		public static string Quote(string name)
		{
			return "\"" + name.Replace("\"", "\"\"") + "\"";
		}

		/// <summary>
		/// A table, function or type name, with its schema when it has one (dbo.Name).
		/// </summary>
		public static string QuoteQualified(string name)
		{
			// Each dot-separated part is quoted on its own, so dbo.Name gives "dbo"."Name". A dot
			// inside a name always splits it.
			return string.Join(".", name.Split('.').Select(Quote));
		}

		public static string TypeName(DbType dbtype)
		{
			// Unsigned types move up one size to fit their range: UInt16 to integer, UInt32 to
			// bigint and UInt64 to numeric. Byte also becomes smallint, since PostgreSQL has no
			// one-byte integer type. Boolean becomes integer to hold the 0/1 flags. Every unlisted
			// type, strings included, falls back to text.
			switch (dbtype)
			{
				case DbType.Boolean:
				case DbType.Int32:
				case DbType.UInt16:
					return "integer";
				case DbType.Byte:
				case DbType.SByte:
				case DbType.Int16:
					return "smallint";
				case DbType.Int64:
				case DbType.UInt32:
					return "bigint";
				case DbType.UInt64:
				case DbType.Decimal:
				case DbType.Currency:
				case DbType.VarNumeric:
					return "numeric";
				case DbType.Single:
					return "real";
				case DbType.Double:
					return "double precision";
				case DbType.Binary:
					return "bytea";
				case DbType.Date:
					return "date";
				case DbType.DateTime:
				case DbType.DateTime2:
					return "timestamp";
				case DbType.Guid:
					return "uuid";
				default:
					return "text";
			}
		}

		/// <summary>
		/// A table that lives for one batch.
		/// </summary>
		public string CreateTable(Table table)
		{
			// A table variable of a user-defined type copies that type's columns and defaults
			// through LIKE. Any other table must be an InlineDefinedTable, or the cast below
			// throws.
			UserDefinedTableVariable typed = table as UserDefinedTableVariable;
			if (typed != null)
				return "CREATE TEMP TABLE " + QuoteQualified(table.Name) + " (LIKE " + QuoteQualified(typed.TypeName) + " INCLUDING DEFAULTS) ON COMMIT DROP";
			InlineDefinedTable inline = (InlineDefinedTable)table;
			// Identity columns become serial, so the database supplies their values. Unique adds a
			// per-column constraint.
			List<string> definitions = inline.Columns
				.Select(c => Quote(c.Name) + " " + (c.Identity ? "serial" : TypeName(c.DbType)) + (c.Unique ? " UNIQUE" : ""))
				.ToList();
			// The key is written as a table constraint after the columns, so it can span several
			// of them, e.g. PRIMARY KEY ("A", "B").
			if (inline.PrimaryKey.Count > 0)
				definitions.Add("PRIMARY KEY (" + string.Join(", ", inline.PrimaryKey.Select(c => Quote(c.Name))) + ")");
			// ON COMMIT DROP removes the table when the surrounding transaction commits.
			return "CREATE TEMP TABLE " + QuoteQualified(table.Name) + " (" + string.Join(", ", definitions) + ") ON COMMIT DROP";
		}

		public string Select(SelectStatement select)
		{
			SimpleSelectStatement simple = select as SimpleSelectStatement;
			// A simple select with assignments lists only their values, without aliases. Otherwise
			// each column gets its alias or, lacking one, Column plus its index; for example,
			// index 2 gives "Column2". Rendering the columns here gives their sources first claim
			// on alias names.
			List<string> columns = simple != null && simple.Assignments.Count > 0
				? simple.Assignments.Select(a => Render(a.Value)).ToList()
				: select.Columns.Select(c => Render(c.Expression) + " AS " + Quote(c.Alias ?? "Column" + c.Index)).ToList();
			return Select(select, columns);
		}

		private string Select(SelectStatement select, List<string> columns)
		{
			// With no columns the constant 1 is listed, so the statement still returns one row per
			// matching source row.
			string text = "SELECT " + (columns.Count > 0 ? string.Join(", ", columns) : "1")
				+ From(select.Sources)
				+ Where(select.Sources, select.WhereClause);
			if (select.OrderTerms.Count > 0)
				text += " ORDER BY " + string.Join(", ", select.OrderTerms.Select(t => Render(t.Expression) + (t.Sort == Sort.Descending ? " DESC" : " ASC")));

			SimpleSelectStatement simple = select as SimpleSelectStatement;
			PagedSelectStatement paged = select as PagedSelectStatement;
			// TopOne and PageSize both become LIMIT. A page size of zero or less leaves the result
			// unlimited.
			if (simple != null && simple.TopOne)
				text += " LIMIT 1";
			if (paged != null && paged.PageSize > 0)
				text += " LIMIT " + paged.PageSize.ToString(CultureInfo.InvariantCulture);
			// The LIMIT is added before the union, and both sides are parenthesized. Each side's
			// ORDER BY and LIMIT therefore apply to that side alone, e.g. (SELECT … LIMIT 1) UNION
			// (SELECT …).
			if (simple != null && simple.Union != null)
				text = "(" + text + ") UNION (" + Select(simple.Union) + ")";
			return text;
		}

		public string Insert(InsertStatement insert)
		{
			if (insert.OutputClause != null)
				throw new NotSupportedException("Insert with an output clause");
			string text = "INSERT INTO " + QuoteQualified(insert.Target.Name);
			if (insert.InsertColumns.Count > 0)
				text += " (" + string.Join(", ", insert.InsertColumns.Select(c => Quote(c.ColumnName))) + ")";
			// Without a source select, the column values form one VALUES row. With no columns,
			// DEFAULT VALUES inserts a row of defaults.
			if (insert.FromSelect == null)
				return text + (insert.InsertColumns.Count > 0 ? " VALUES (" + string.Join(", ", insert.InsertColumns.Select(c => Render(c.Value))) + ")" : " DEFAULT VALUES");
			// The insert columns' values replace the select's own column list, in the same order
			// as the column names. The select's FROM, WHERE, ORDER BY and LIMIT still apply.
			if (insert.InsertColumns.Count > 0)
				return text + " " + Select(insert.FromSelect, insert.InsertColumns.Select(c => Render(c.Value)).ToList());
			// Without a column list, the select's columns fill the table's columns by position.
			return text + " " + Select(insert.FromSelect);
		}

		public string Update(UpdateStatement update)
		{
			// Extra sources and their joins follow the SET list as UPDATE … FROM. Their own
			// conditions are merged with the where terms.
			return "UPDATE " + QuoteQualified(update.Target.Name)
				+ " SET " + string.Join(", ", update.Assignments.Select(a => Quote(a.ColumnName) + " = " + Render(a.Value)))
				+ From(update.Sources)
				+ Where(update.Sources, update.WhereClause);
		}

		public string Delete(DeleteStatement delete)
		{
			// The empty array means only the where terms restrict the delete; no source conditions
			// are added.
			return "DELETE FROM " + QuoteQualified(delete.Target.Name) + Where(new FromClause[0], delete.WhereClause);
		}

		/// <summary>
		/// Procedures are functions here; output parameters come back as the columns of its row.
		/// </summary>
		public string Procedure(ProcedureStatement procedure)
		{
			// Arguments are rendered in order, so each literal or variable becomes the next
			// placeholder.
			string call = QuoteQualified(procedure.Name) + "(" + string.Join(", ", procedure.Parameters.Select(Render)) + ")";
			// With output parameters, SELECT * FROM reads the function's result row as columns.
			// Otherwise the call's single value is selected.
			return procedure.OutputParameters.Count > 0 ? "SELECT * FROM " + call : "SELECT " + call;
		}

		public string Condition(Predicate condition)
		{
			// Yields a one-row, one-column result of integer 1 or 0.
			return "SELECT CASE WHEN " + Render(condition) + " THEN 1 ELSE 0 END";
		}

		private string From(IList<FromClause> sources)
		{
			// With no sources the FROM keyword is left out entirely, which PostgreSQL accepts.
			if (sources.Count == 0)
				return "";
			// Top-level sources are separated by commas, a cross product that only the WHERE terms
			// narrow. Each source is followed by its own join chain.
			return " FROM " + string.Join(", ", sources.Select(s => SourceAs(s) + Joins(s)));
		}

		private string Joins(FromClause from)
		{
			// Recursion places a join's own joins right after it: A→B→C gives A … JOIN B ON … JOIN
			// C ON …. Join conditions go into ON here and never into WHERE. A join without
			// conditions gets ON TRUE, since the syntax requires an ON clause.
			return string.Concat(from.Joins.Select(join =>
				(join.IsInner ? " INNER JOIN " : " LEFT JOIN ") + SourceAs(join)
				+ " ON " + (join.Conditions.Count > 0 ? string.Join(" AND ", join.Conditions.Select(Render)) : "TRUE")
				+ Joins(join)));
		}

		/// <summary>
		/// The conditions given to the first sources filter their rows, so they join the where
		/// clause.
		/// </summary>
		private string Where(IEnumerable<FromClause> sources, LogicPredicate where)
		{
			// Only the top-level sources contribute conditions here; conditions on joins were
			// already rendered into their ON clauses.
			List<string> terms = sources.SelectMany(s => s.Conditions).Concat(where.Terms).Select(Render).ToList();
			if (terms.Count == 0)
				return "";
			string text = string.Join(" AND ", terms);
			// Polarity false negates the whole conjunction, source conditions included. For
			// example, source condition a and where term b give WHERE NOT (a AND b).
			return " WHERE " + (where.Polarity ? text : "NOT (" + text + ")");
		}

		private string SourceAs(FromClause from)
		{
			// The alias is assigned before the source body is rendered, so a nested select renders
			// its own sources after this one has claimed its name.
			string alias = Quote(Alias(from));
			Source source = from.Source;
			if (source is Table)
				return QuoteQualified(((Table)source).Name) + " AS " + alias;
			if (source is SelectStatement)
				return "(" + Select((SelectStatement)source) + ") AS " + alias;
			if (source is FunctionExpression)
				return Render((FunctionExpression)source) + " AS " + alias;
			// A source that is none of the three types above must be a Vector, or this cast
			// throws.
			Vector vector = (Vector)source;
			// A vector becomes an inline VALUES list with one single-column row per item. For
			// example, two literal items aliased V with field ID give (VALUES (@p0), (@p1)) AS
			// "V"("ID").
			string rows = vector.Values.Items.Count > 0
				? "(VALUES " + string.Join(", ", vector.Values.Items.Select(v => "(" + Render(v) + ")")) + ")"
				: "(SELECT NULL WHERE FALSE)";
			return rows + " AS " + alias + "(" + Quote(vector.FieldName) + ")";
		}

		/// <summary>
		/// Each source of the statement gets its own alias: the one asked for, or its table name,
		/// numbered when another source already uses it.
		/// </summary>
		private string Alias(FromClause from)
		{
			// The alias is fixed the first time a clause is rendered, whether through a column, a
			// FROM entry or a condition. Rendering order therefore decides which of two same-named
			// sources keeps the plain name. For example, three sources named Asset get Asset,
			// Asset2 and Asset3.
			string alias;
			if (!_aliases.TryGetValue(from, out alias))
			{
				// A non-table source without an alias has no name of its own, so it starts from
				// Source.
				string wanted = from.Alias ?? "Source";
				alias = wanted;
				for (int n = 2; _usedAliases.Contains(alias); ++n)
					alias = wanted + n.ToString(CultureInfo.InvariantCulture);
				_usedAliases.Add(alias);
				_aliases.Add(from, alias);
			}
			return alias;
		}

		private string Parameter(object value, DbType dbtype)
		{
			Parameters.Add(new KeyValuePair<object, DbType>(value ?? DBNull.Value, dbtype));
			return "@p" + (Parameters.Count - 1).ToString(CultureInfo.InvariantCulture);
		}

		public string Render(Predicate pred)
		{
			string text;
			switch (pred.Type)
			{
				case PredicateType.Constant:
					// A constant applies its polarity directly, so it is never wrapped in NOT.
					return pred.Polarity ? "TRUE" : "FALSE";
				case PredicateType.And:
				case PredicateType.Or:
					IList<Predicate> terms = ((LogicPredicate)pred).Terms;
					// An empty group takes its identity value: an empty And is TRUE and an empty
					// Or is FALSE. Non-empty groups are parenthesized, so an outer NOT or AND
					// keeps its meaning.
					text = terms.Count == 0
						? (pred.Type == PredicateType.And ? "TRUE" : "FALSE")
						: "(" + string.Join(pred.Type == PredicateType.And ? " AND " : " OR ", terms.Select(Render)) + ")";
					break;
				case PredicateType.Expression:
					// Holds when the value is not zero, matching the integer flags. A NULL value
					// compares as unknown and so does not hold.
					text = "(" + Render(((UnaryPredicate)pred).Expression) + ") <> 0";
					break;
				case PredicateType.Exists:
					// The subquery renders with its own parentheses, giving EXISTS (SELECT …).
					text = "EXISTS " + Render(((UnaryPredicate)pred).Expression);
					break;
				case PredicateType.IsNull:
					text = Render(((UnaryPredicate)pred).Expression) + " IS NULL";
					break;
				case PredicateType.In:
					BinaryPredicate membership = (BinaryPredicate)pred;
					ListExpression list = membership.Right as ListExpression;
					// An empty list would render as IN (), which PostgreSQL rejects, so it becomes
					// FALSE; negated, it becomes NOT (FALSE) and holds for every row. A subquery
					// on the right renders with its own parentheses.
					text = list != null && list.Items.Count == 0 ? "FALSE" : Render(membership.Left) + " IN " + Render(membership.Right);
					break;
				default:
					BinaryPredicate comparison = (BinaryPredicate)pred;
					text = Render(comparison.Left) + ComparisonOperator(pred.Type) + Render(comparison.Right);
					break;
			}
			// Negation wraps the finished text; for example, NotEqual(a, b) gives NOT (a = b).
			return pred.Polarity ? text : "NOT (" + text + ")";
		}

		private static string ComparisonOperator(PredicateType type)
		{
			switch (type)
			{
				case PredicateType.Equal: return " = ";
				case PredicateType.LessThan: return " < ";
				case PredicateType.LessOrEqual: return " <= ";
				case PredicateType.GreaterThan: return " > ";
				case PredicateType.GreaterOrEqual: return " >= ";
				// In and the logic types are handled by the caller, so only the comparison types
				// arrive here. Any other type throws.
				default: throw new NotSupportedException(type.ToString());
			}
		}

		public string Render(Expression expr)
		{
			switch (expr.Type)
			{
				case ExpressionType.Null:
					return "NULL";
				case ExpressionType.RowCount:
					// Each use of the row count adds another parameter holding the same number.
					return Parameter(_rowcount, DbType.Int32);
				case ExpressionType.Literal:
					LiteralExpression literal = (LiteralExpression)expr;
					if (literal.Value == null || literal.Value == DBNull.Value)
						return "NULL";
					// Only the numeric types accepted by IsNumber are written inline; a literal of
					// any other type is still parameterized. The invariant culture keeps the
					// decimal point, so 1.5 never renders as 1,5.
					if (literal.ParameterizationForbidden && IsNumber(literal.Value))
						return Convert.ToString(literal.Value, CultureInfo.InvariantCulture);
					return Parameter(literal.Value, literal.DbType);
				case ExpressionType.Variable:
					Variable variable = (Variable)expr;
					// An unassigned variable that has an initial expression stands for that
					// expression, rendered inline in parentheses. Otherwise its current value is
					// sent as a parameter.
					if (variable.Initial != null && !variable.IsAssigned)
						return "(" + Render(variable.Initial) + ")";
					return Parameter(variable.Value, variable.DbType);
				case ExpressionType.Field:
					FromClause.Field field = (FromClause.Field)expr;
					// Going through the alias map makes the field name match the one its source
					// received in FROM.
					return Quote(Alias(field.From)) + "." + Quote(field.ColumnName);
				case ExpressionType.FieldReference:
					FieldReferenceExpression reference = (FieldReferenceExpression)expr;
					// A field reference names its table directly and bypasses the alias map.
					return QuoteQualified(reference.Table) + "." + Quote(reference.Column);
				case ExpressionType.Predicate:
					// A predicate used as a value becomes integer 1 or 0.
					return "(CASE WHEN " + Render(((PredicateExpression)expr).Predicate) + " THEN 1 ELSE 0 END)";
				case ExpressionType.Subquery:
					return "(" + Select(((SubqueryExpression)expr).SelectStatement) + ")";
				case ExpressionType.Function:
					FunctionExpression function = (FunctionExpression)expr;
					return QuoteQualified(function.Name) + "(" + string.Join(", ", function.Arguments.Select(Render)) + ")";
				case ExpressionType.List:
					// Rendered as a parenthesized list, the form that IN expects.
					return "(" + string.Join(", ", ((ListExpression)expr).Items.Select(Render)) + ")";
				case ExpressionType.Concatenation:
					// Items are joined with ||; in PostgreSQL, any NULL item makes the whole
					// result NULL.
					return "(" + string.Join(" || ", ((ListExpression)expr).Items.Select(Render)) + ")";
				case ExpressionType.Addition:
				case ExpressionType.Subtraction:
				case ExpressionType.Multiplication:
				case ExpressionType.Division:
				case ExpressionType.Modulo:
				case ExpressionType.BitwiseAnd:
				case ExpressionType.BitwiseOr:
					ArithmeticExpression arithmetic = (ArithmeticExpression)expr;
					// Every operation is parenthesized, so nesting keeps its grouping: (a + b) * c
					// renders as ((a + b) * c).
					return "(" + Render(arithmetic.Expression1) + ArithmeticOperator(expr.Type) + Render(arithmetic.Expression2) + ")";
				case ExpressionType.Cast:
					CastExpression cast = (CastExpression)expr;
					// Uses the same type mapping as CreateTable.
					return "CAST(" + Render(cast.Expression) + " AS " + TypeName(cast.DbType) + ")";
				case ExpressionType.IfNull:
					IfNullExpression ifnull = (IfNullExpression)expr;
					return "COALESCE(" + Render(ifnull.Test) + ", " + Render(ifnull.Replacement) + ")";
				case ExpressionType.NullIf:
					NullIfExpression nullif = (NullIfExpression)expr;
					return "NULLIF(" + Render(nullif.Left) + ", " + Render(nullif.Right) + ")";
				case ExpressionType.Switch:
					SwitchExpression switchexpr = (SwitchExpression)expr;
					// A simple CASE compares Test with each Match in order, and the first match
					// gives the result.
					return "CASE " + Render(switchexpr.Test)
						+ string.Concat(switchexpr.Clauses.Cast<SwitchExpression.Clause>().Select(c => " WHEN " + Render(c.Match) + " THEN " + Render(c.Result)))
						+ " ELSE " + Render(switchexpr.Default) + " END";
				case ExpressionType.Case:
					CaseExpression caseexpr = (CaseExpression)expr;
					// A searched CASE evaluates each Test in order and returns the Result of the
					// first one that holds.
					return "CASE" + string.Concat(caseexpr.Clauses.Cast<CaseExpression.Clause>().Select(c => " WHEN " + Render(c.Test) + " THEN " + Render(c.Result)))
						+ " ELSE " + Render(caseexpr.Default) + " END";
				case ExpressionType.DateDiff:
					DateDiffExpression datediff = (DateDiffExpression)expr;
					// Subtracting two dates gives a whole day count, so the time of day is dropped
					// first. For example, an end at 01:00 and a begin at 23:00 on the day before
					// give 1.
					return "(CAST(" + Render(datediff.EndDate) + " AS date) - CAST(" + Render(datediff.BeginDate) + " AS date))";
				case ExpressionType.DateAdd:
					DateAddExpression dateadd = (DateAddExpression)expr;
					// Adds Number days as an interval and keeps the time of day; a Number of 3
					// adds three days.
					return "(" + Render(dateadd.Date) + " + " + Render(dateadd.Number) + " * INTERVAL '1 day')";
				case ExpressionType.CurrentDate:
					// Gives the current UTC time as a timestamp without a time zone.
					return "(now() AT TIME ZONE 'UTC')";
				case ExpressionType.BlobHandle:
					// The handle of a blob column is the ID of its row, as four bytes.
					return "int4send(" + Quote(Alias(((BlobHandleExpression)expr).BlobField.From)) + ".\"ID\")";
			}

			// Every remaining type wraps exactly one expression, rendered once and placed into the
			// text below.
			string inner = Render(((UnaryExpression)expr).InnerExpression);
			switch (expr.Type)
			{
				// In PostgreSQL, count returns bigint, so the result is cast to integer.
				case ExpressionType.Count: return "CAST(count(" + inner + ") AS integer)";
				case ExpressionType.Sum: return "sum(" + inner + ")";
				case ExpressionType.Max: return "max(" + inner + ")";
				case ExpressionType.Min: return "min(" + inner + ")";
				// Used inside an aggregate, so Count over Distinct gives count(DISTINCT x).
				case ExpressionType.Distinct: return "DISTINCT " + inner;
				case ExpressionType.BitwiseNot: return "(~" + inner + ")";
				case ExpressionType.DateValue: return "CAST(" + inner + " AS date)";
				// Keeps the timestamp type but sets the time to midnight.
				case ExpressionType.DateWithoutTime: return "date_trunc('day', " + inner + ")";
				// EXTRACT(DOW) counts Sunday as 0, so adding 1 numbers Sunday as 1 through
				// Saturday as 7.
				case ExpressionType.DayOfWeek: return "(CAST(EXTRACT(DOW FROM " + inner + ") AS integer) + 1)";
				case ExpressionType.DataLength: return "octet_length(" + inner + ")";
				case ExpressionType.Upper: return "upper(" + inner + ")";
				default: throw new NotSupportedException(expr.Type.ToString());
			}
		}

		private static string ArithmeticOperator(ExpressionType type)
		{
			switch (type)
			{
				case ExpressionType.Addition: return " + ";
				case ExpressionType.Subtraction: return " - ";
				case ExpressionType.Multiplication: return " * ";
				case ExpressionType.Division: return " / ";
				case ExpressionType.Modulo: return " % ";
				case ExpressionType.BitwiseAnd: return " & ";
				// Render passes only the seven arithmetic types, so BitwiseOr is the only one that
				// reaches this default.
				default: return " | ";
			}
		}

		private static bool IsNumber(object value)
		{
			// Only these six types count as numbers; float, sbyte and unsigned values are always
			// parameterized.
			return value is int || value is long || value is short || value is byte || value is decimal || value is double;
		}
	}
}
