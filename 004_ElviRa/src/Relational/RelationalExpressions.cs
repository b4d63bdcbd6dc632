/*
 * Builds relational scalar expressions as a tree of Expression subclasses, each tagged with an
 * ExpressionType and reporting a DbType. Static factories on Expression, implicit conversions from
 * CLR values and operator overloads are the usual way to create nodes, since most subclass
 * constructors are internal. Infer maps an arbitrary object to a node by its runtime type, and the
 * IEnumerable overloads of List and Concatenation run each element through it. Comparison
 * operators and methods pass pairs of expressions to Predicate factories, while OfPredicate and
 * the Predicate conversion turn predicates back into expressions. A few constants and Count() are
 * shared static instances.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace ElviRa.Relational 
{
	/// <summary>
	/// Base node; Type identifies the kind of node, and DbType is Object unless a subclass
	/// overrides it, as Literal, Cast, Predicate and List nodes do.
	/// </summary>
	public class Expression 
	{
		public readonly ExpressionType Type;

		public virtual DbType DbType { get { return DbType.Object; } }

		/// <summary>inference of a constant expression from a literal</summary>
		public static Expression Infer(object value)	
		{
			// Checks run in order and the first match wins, so an Expression is returned unchanged
			// and a Predicate is converted through OfPredicate.
			if (value is Expression)
				return (Expression)value;
			if (value is Predicate) 
				return OfPredicate((Predicate)value);
			if (value == DBNull.Value)
				return Null();
			// String and byte[] must be tested before IEnumerable, because both implement it and
			// would otherwise become lists of characters or bytes. A 10-character string becomes
			// StringFixedLength, while a 5000-character one becomes String.
			if (value is string)
				return Literal(value, ((string)value).Length > 4000 ? DbType.String : DbType.StringFixedLength);
			if (value is byte[])
				return Literal(value, DbType.Binary);
			// Any other enumerable becomes a List whose elements are each inferred, recursively,
			// through List(IEnumerable).
			if (value is IEnumerable)
				return List((IEnumerable)value);
			if (value is bool)
				return Literal(value, DbType.Boolean);
			if (value is DateTime)
				return Literal(value, DbType.DateTime);
			if (value is Guid)
				return Literal(value, DbType.Guid);
			// Rank values are stored as their Int32 cast, not as the Rank object.
			if (value is Rank)
				return Literal((Int32)(Rank)value, DbType.Int32);
			if (value is byte)
				return Literal(value, DbType.Byte);
			if (value is Int16)
				return Literal(value, DbType.Int16);
			// Unlike the implicit int conversion, this always builds a new literal, so Infer(1)
			// does not return the shared non-parameterized One() instance.
			if (value is Int32)
				return Literal(value, DbType.Int32);
			if (value is Int64)
				return Literal(value, DbType.Int64);
			if (value is sbyte)
				return Literal(value, DbType.SByte);
			if (value is UInt16)
				return Literal(value, DbType.UInt16);
			if (value is UInt32)
				return Literal(value, DbType.UInt32);
			if (value is UInt64)
				return Literal(value, DbType.UInt64);
			if (value is Single)
				return Literal(value, DbType.Single);
			if (value is double)
				return Literal(value, DbType.Double);
			if (value is decimal)
				return Literal(value, DbType.Decimal);
			
			// A null value matches none of the checks above and also ends here.
			throw new System.ArgumentTypeException(value);
		}

		/// <summary>
		/// Shared singletons returned by the factories below. The integer constants are marked
		/// DoNotParameterize.
		/// </summary>
		private static readonly Expression _nullexpr = new Expression(ExpressionType.Null);
		private static readonly Expression _negoneexpr = new LiteralExpression(DbType.Int32, -1).DoNotParameterize();
		private static readonly Expression _zeroexpr = new LiteralExpression(DbType.Int32, 0).DoNotParameterize();
		private static readonly Expression _oneexpr = new LiteralExpression(DbType.Int32, 1).DoNotParameterize();
		/// <summary>
		/// Static initializers run in textual order, so _oneexpr must be declared above this line;
		/// otherwise One() would still return null here.
		/// </summary>
		private static readonly Expression _countexpr = new UnaryExpression(ExpressionType.Count, One());
		private static readonly Expression _rowcountexpr = new Expression(ExpressionType.RowCount);
        public static Expression Null() { return _nullexpr; }
		public static Expression NegativeOne() { return _negoneexpr; }
        public static Expression Zero() { return _zeroexpr; }
        public static Expression One() { return _oneexpr; }

		public static LiteralExpression Literal(object value, DbType dbtype) { return new LiteralExpression(dbtype,value); }
		/// <summary>
		/// Ansi strings use a threshold of 8000 characters, unlike the 4000 used for Unicode
		/// strings: 8000 characters stay AnsiStringFixedLength, and 8001 become AnsiString.
		/// </summary>
		public static LiteralExpression Ansi(string value) { return Literal(value, value.Length > 8000 ? DbType.AnsiString : DbType.AnsiStringFixedLength); }
		public static LiteralExpression DateTime2(DateTime value) { return Literal(value, DbType.DateTime2); }
		public static Expression OfPredicate(Predicate pred)
		{
			// A constant predicate becomes the shared 1 or 0 according to its polarity. A positive
			// expression predicate is unwrapped to its inner expression. Anything else is wrapped
			// in a PredicateExpression.
			if(pred.Type == PredicateType.Constant)
				return pred.Polarity ? One() : Zero();
			if(pred.Type == PredicateType.Expression && pred.Polarity)
				return ((UnaryPredicate)pred).Expression;
			return new PredicateExpression(pred);
		}

		public static IfNullExpression IfNull(Expression testexpr, Expression replacementexpr) { return new IfNullExpression(testexpr, replacementexpr); }
		public static NullIfExpression NullIf(Expression leftexpr, Expression rightexpr) { return new NullIfExpression(leftexpr, rightexpr); }
		
		public static ListExpression List() { return new ListExpression(ExpressionType.List); }
		public static ListExpression List(params Expression[] exprs)
		{
			ListExpression list = new ListExpression(ExpressionType.List);
			foreach(Expression e in exprs)
				list.Add(e);
			return list;
		}
		/// <summary>
		/// Each element goes through Infer, so nested enumerables are flattened by
		/// ListExpression.Add, and an element of an unsupported type makes Infer throw.
		/// </summary>
		public static ListExpression List(IEnumerable values)
		{
			ListExpression list = new ListExpression(ExpressionType.List);
			foreach(object o in values)
				list.Add(Infer(o));
			return list;
		}

		public static SwitchExpression Switch(Expression testexpr, Expression defaultexpr) {return new SwitchExpression(testexpr,defaultexpr);}
		public static CaseExpression Case(Expression defaultexpr) {return new CaseExpression(defaultexpr);}

		public static SubqueryExpression Subquery(SimpleSelectStatement subquery) {return new SubqueryExpression(subquery);}
		public static FunctionExpression Function(string name, params Expression[] args) {return new FunctionExpression(name, args);}

		public static ArithmeticExpression Addition(Expression expr1, Expression expr2) {return new ArithmeticExpression(ExpressionType.Addition, expr1, expr2);}
        public static ArithmeticExpression Subtraction(Expression expr1, Expression expr2){return new ArithmeticExpression(ExpressionType.Subtraction, expr1, expr2);}
        public static ArithmeticExpression Multiplication(Expression expr1, Expression expr2){return new ArithmeticExpression(ExpressionType.Multiplication, expr1, expr2);}
        public static ArithmeticExpression Division(Expression expr1, Expression expr2){return new ArithmeticExpression(ExpressionType.Division, expr1, expr2);}
		public static ArithmeticExpression Modulo(Expression expr1, Expression expr2) {return new ArithmeticExpression(ExpressionType.Modulo, expr1, expr2);}

		public static ArithmeticExpression BitwiseAnd(Expression expr1, Expression expr2) {return new ArithmeticExpression(ExpressionType.BitwiseAnd, expr1, expr2);}
		public static ArithmeticExpression BitwiseOr(Expression expr1, Expression expr2) { return new ArithmeticExpression(ExpressionType.BitwiseOr, expr1, expr2); }
		public static UnaryExpression BitwiseNot(Expression expr) {return new UnaryExpression(ExpressionType.BitwiseNot, expr);}

		public static CastExpression Cast(Expression expr, DbType type) {return new CastExpression(expr, type);}

		/// <summary>
		/// Concatenation reuses ListExpression under a different ExpressionType, so it gets the
		/// same flattening and item-type tracking as List.
		/// </summary>
		public static ListExpression Concatenation() {return new ListExpression(ExpressionType.Concatenation);}
		public static ListExpression Concatenation(params Expression[] exprs)
		{
			ListExpression concatenation = new ListExpression(ExpressionType.Concatenation);
			foreach(Expression e in exprs)
				concatenation.Add(e);
			return concatenation;
		}
		public static ListExpression Concatenation(IEnumerable values)
		{
			ListExpression concatenation = new ListExpression(ExpressionType.Concatenation);
			foreach(object o in values)
				concatenation.Add(Infer(o));
			return concatenation;
		}

		/// <summary>
		/// Returns one shared UnaryExpression over One(). Its public InnerExpression field is
		/// therefore seen by every caller of Count().
		/// </summary>
		public static Expression Count() {return _countexpr;}
		public static Expression RowCount() { return _rowcountexpr; }
		public static Expression Count(Expression inner) {return new UnaryExpression(ExpressionType.Count, inner);}
		public static UnaryExpression Sum(Expression summand) {return new UnaryExpression(ExpressionType.Sum, summand);}
		public static UnaryExpression Max(Expression inner) {return new UnaryExpression(ExpressionType.Max, inner);}
		public static UnaryExpression Min(Expression inner) {return new UnaryExpression(ExpressionType.Min, inner);}

		public static DateDiffExpression DateDiff(DatePart datepart, Expression begindate, Expression enddate) {return new DateDiffExpression(datepart, begindate, enddate);}
		public static DateAddExpression DateAdd(DatePart datepart, Expression number, Expression date) {return new DateAddExpression(datepart, number, date);}
		public static UnaryExpression DateValue(Expression dateTime) {return new UnaryExpression(ExpressionType.DateValue, dateTime);}
		public static UnaryExpression DayOfWeek(Expression dateTime) { return new UnaryExpression(ExpressionType.DayOfWeek, dateTime); }
		public static UnaryExpression DateWithoutTime(Expression dateTime) { return new UnaryExpression(ExpressionType.DateWithoutTime, dateTime); }

		public static BlobHandleExpression BlobHandle(FromClause.Field blobfield) { return new BlobHandleExpression(blobfield); }

		public static UnaryExpression DataLength(Expression inner) { return new UnaryExpression(ExpressionType.DataLength, inner); }
		public static CurrentDateExpression CurrentDate() { return new CurrentDateExpression(); }

		public static UnaryExpression Upper(Expression inner) { return new UnaryExpression(ExpressionType.Upper, inner); }

		// implicit conversions/coercions of host value expressions to relational expressions
		public static implicit operator Expression(Predicate pred) {return OfPredicate(pred);}
		public static implicit operator Expression(DBNull n) {return Null();}
		/// <summary>
		/// A null string or byte array maps to Null(). Otherwise the same 4000-character threshold
		/// as Infer applies.
		/// </summary>
		public static implicit operator Expression(string s) {return s==null ? Null() : Literal(s, s.Length > 4000 ? DbType.String : DbType.StringFixedLength);}
		public static implicit operator Expression(bool b) {return Literal(b, DbType.Boolean);}
		public static implicit operator Expression(DateTime d) {return Literal(d, DbType.DateTime);}
		public static implicit operator Expression(byte[] bin) {return bin==null ? Null() : Literal(bin, DbType.Binary);}
		public static implicit operator Expression(Guid g) {return Literal(g, DbType.Guid);}

		public static implicit operator Expression(byte i) {return Literal(i, DbType.Byte);}
		public static implicit operator Expression(Int16 i) {return Literal(i, DbType.Int16);}
		/// <summary>
		/// -1, 0 and 1 map to the shared non-parameterized constants; every other int gets a new
		/// Int32 literal.
		/// </summary>
		public static implicit operator Expression(Int32 i) { return i==-1 ? NegativeOne() : i==0 ? Zero() : i==1 ? One() : Literal(i, DbType.Int32); }
		/// <summary>
		/// Casting to Expression routes a present value through the Int32 conversion above, so a
		/// value of 1 yields One().
		/// </summary>
		public static implicit operator Expression(Int32? i) { return i.HasValue ? (Expression)i.Value : Null(); }
		public static implicit operator Expression(Int64 i) {return Literal(i, DbType.Int64);}
		public static implicit operator Expression(sbyte i) {return Literal(i, DbType.SByte);}
		public static implicit operator Expression(UInt16 i) {return Literal(i, DbType.UInt16);}
		public static implicit operator Expression(UInt32 i) {return Literal(i, DbType.UInt32);}
		public static implicit operator Expression(UInt64 i) {return Literal(i, DbType.UInt64);}
		public static implicit operator Expression(float r) {return Literal(r, DbType.Single);}
		public static implicit operator Expression(double r) {return Literal(r, DbType.Double);}
		public static implicit operator Expression(decimal r) {return Literal(r, DbType.Decimal);}

		/// <summary>
		/// The protected constructor only sets Type. Plain Expression instances are created here
		/// only for Null and RowCount.
		/// </summary>
		protected Expression(ExpressionType type) 
		{ 
			Type = type;
		}

		public override string ToString() { return Type.ToString(); }
		
		public Predicate IsLessThan(Expression other) { return Predicate.LessThan(this, other); }
        public Predicate IsGreaterThan(Expression other) { return Predicate.GreaterThan(this, other); }
        public Predicate IsLessThanOrEqualTo(Expression other) { return Predicate.LessOrEqual(this, other); }
        public Predicate IsGreaterThanOrEqualTo(Expression other) { return Predicate.GreaterOrEqual(this, other); }
			
		public Predicate IsNull() { return Predicate.IsNull(this); }
		public Predicate IsNotNull() { return Predicate.IsNotNull(this); }

		public Expression IfNullThen(Expression other) { return IfNull(this, other); }

		public static Expression Distinct(Expression inner) {return new UnaryExpression(ExpressionType.Distinct, inner);}

		// operator sugar for arithmetic
		public static Expression operator *(Expression multiplicand, Expression multiplier) {return Multiplication(multiplicand, multiplier);}
		/// <summary>
		/// Only * and + are overloaded; subtraction, division and modulo need the static factories.
		/// </summary>
		public static Expression operator +(Expression addend, Expression other) { return Addition(addend, other);}

		// operator sugar for comparisons
		public static Predicate operator <(Expression a, Expression b) {return Predicate.LessThan(a, b);}
		/// <summary>
		/// C# requires &lt; and &gt; (and &lt;= and &gt;=) to be declared in pairs; each hands both
		/// operands to the matching Predicate factory.
		/// </summary>
		public static Predicate operator >(Expression a, Expression b) {return Predicate.GreaterThan(a, b);}
		public static Predicate operator <=(Expression a, Expression b) {return Predicate.LessOrEqual(a, b);}
		public static Predicate operator >=(Expression a, Expression b) {return Predicate.GreaterOrEqual(a, b);}

		// method sugar for everything else
		public Predicate EqualTo(Expression other) {return Predicate.Equal(this, other);}
		/// <summary>
		/// No == or != overload is declared, so equality comparisons are built with EqualTo and
		/// NotEqualTo instead of operators.
		/// </summary>
		public Predicate NotEqualTo(Expression other) {return Predicate.NotEqual(this, other);}
		public Predicate IsIn(SubqueryExpression subquery) {return Predicate.In(this, subquery);}
		public Predicate Is(Expression other) {return Predicate.Is(this, other);}
		public Predicate IsNot(Expression other) {return Predicate.IsNot(this, other);}
	}

	public class DateDiffExpression : Expression
	{
		public readonly DatePart DatePart;
		public readonly Expression BeginDate, EndDate;

		/// <summary>
		/// BeginDate and EndDate keep the argument order given here.
		/// </summary>
		public DateDiffExpression(DatePart datepart, Expression begindate, Expression enddate) : base(ExpressionType.DateDiff)
		{
			DatePart = datepart;
			BeginDate = begindate;
			EndDate = enddate;
		}

		public override string ToString()
		{
			return $"{base.ToString()}({DatePart},{BeginDate},{EndDate})";
		}
	}

	public class DateAddExpression : Expression
	{
		public readonly DatePart DatePart;
		public readonly Expression Date, Number;

		/// <summary>
		/// The constructor takes the number before the date, while ToString prints the date first.
		/// </summary>
		public DateAddExpression(DatePart datepart, Expression number, Expression date) : base(ExpressionType.DateAdd)
		{
			DatePart = datepart;
			Date = date;
			Number = number;
		}

		public override string ToString()
		{
			return $"{base.ToString()}({DatePart},{Date},{Number})";
		}
	}

	public class UnaryExpression : Expression
	{
		/// <summary>
		/// A public mutable field, unlike the readonly fields of the other node types.
		/// </summary>
		public Expression InnerExpression;

		internal UnaryExpression(ExpressionType type, Expression inner) : base(type) { InnerExpression = inner; }

		public override string ToString() { return $"{base.ToString()}({InnerExpression})"; }
	}

	public class LiteralExpression : Expression
	{
		private readonly System.Data.DbType _dbtype;
		public readonly object Value;
		/// <summary>
		/// The DbType is fixed at construction and returned by the DbType override. Value is kept
		/// as given, boxed, with no conversion.
		/// </summary>
		internal LiteralExpression(System.Data.DbType dbtype, object value) : base(ExpressionType.Literal) { _dbtype = dbtype; Value = value; }

		public override System.Data.DbType DbType { get { return _dbtype; } }

		public override string ToString() { return base.ToString() + '(' + _dbtype + ' ' + Value + ')'; }

		/// <summary>
		/// Sets the flag on this instance and returns it, so it can be chained onto construction,
		/// as the shared constants do.
		/// </summary>
		public LiteralExpression DoNotParameterize()
		{
			ParameterizationForbidden = true;
			return this;
		}

		/// <summary>
		/// Defaults to false and can only be switched on, through DoNotParameterize.
		/// </summary>
		public bool ParameterizationForbidden { get; private set; }
	}

	public class IfNullExpression : Expression
	{
		public readonly Expression Test, Replacement;

		internal IfNullExpression(Expression testexpr, Expression replacementexpr) : base(ExpressionType.IfNull)
		{
			Test = testexpr;
			Replacement = replacementexpr;
		}

		public override string ToString() { return $"{base.ToString()}({Test},{Replacement})"; }
	}

	public class SwitchExpression : Expression
	{
		public readonly Expression Test, Default;
		/// <summary>
		/// An untyped ArrayList of Clause objects, kept in the order Add is called.
		/// </summary>
		public readonly IList Clauses;

		internal SwitchExpression(Expression testexpr, Expression defaultexpr) : base(ExpressionType.Switch)
		{
			Test = testexpr;
			Default = defaultexpr;
			Clauses = new ArrayList();
		}

		/// <summary>
		/// Returns the index of the new clause, as given by ArrayList.Add.
		/// </summary>
		public int Add(Expression match, Expression result) { return Clauses.Add(new Clause(match, result)); }

		public override string ToString() { return $"{base.ToString()}({Test})"; }

		public class Clause
		{
			public readonly Expression Match, Result;
			internal Clause(Expression match, Expression result)
			{
				Match = match;
				Result = result;
			}
		}
	}

	public class CaseExpression : Expression
	{
		public readonly Expression Default;
		public readonly IList Clauses;

		internal CaseExpression(Expression defaultexpr) : base(ExpressionType.Case)
		{
			Default = defaultexpr;
			Clauses = new ArrayList();
		}

		/// <summary>
		/// Pairs a predicate with its result; the clause index is returned as in
		/// SwitchExpression.Add.
		/// </summary>
		public int Add(Predicate test, Expression result) { return Clauses.Add(new Clause(test, result)); }

		public class Clause
		{
			public readonly Predicate Test;
			public readonly Expression Result;
			internal Clause(Predicate test, Expression result)
			{
				Test = test;
				Result = result;
			}
		}
	}

	public class ListExpression : Expression
	{
		/// <summary>
		/// Holds the common DbType of all items, or Object once two items disagree; it stays Object
		/// after that.
		/// </summary>
		private DbType _itemdbtype = DbType.Object;
		private readonly ExpressionCollection _items;
		/// <summary>
		/// Starts true, so an empty list counts as all literals.
		/// </summary>
		private bool _isAllLiterals = true;

		internal ListExpression(ExpressionType type) : base(type)
		{
			_items = new ExpressionCollection();
		}

		public ICollection<Expression> Items { get { return _items;} }
		public DbType ItemDbType { get { return _itemdbtype;} }

		/// <summary>
		/// Nested List nodes are flattened item by item, so List(List(1, 2), 3) holds three items.
		/// An empty nested list adds nothing and leaves both flags unchanged.
		/// </summary>
		public void Add(Expression expr)
		{
			// The check looks only at ExpressionType.List, so a Concatenation added to a list is
			// kept as a single item.
			if(expr.Type == ExpressionType.List)
			{
				foreach(Expression sub in ((ListExpression)expr)._items)
					Add(sub);
			}
			else
			{
				DbType new_dbtype = expr.DbType;
				// The first item sets the type. For example, adding 5 then 7 keeps Int32, and
				// adding "x" next switches the type to Object.
				if(_items.Count == 0)
					_itemdbtype = new_dbtype;
				else if(_itemdbtype != new_dbtype)
					_itemdbtype = DbType.Object;

				// One non-literal item, such as a field reference, clears the flag for good.
				_isAllLiterals &= expr.Type == ExpressionType.Literal;
				
				_items.Add(expr);
			}
		}

		public Expression this[int index] { get { return _items[index]; } }

		/// <summary>
		/// The list reports the common item type as its own DbType, which Add uses when this list
		/// is added to another.
		/// </summary>
		public override DbType DbType { get { return _itemdbtype; } }
		public bool IsAllLiterals	{ get { return _isAllLiterals; } }
	}

	public class SubqueryExpression : Expression
	{
		public readonly SimpleSelectStatement SelectStatement;

		internal SubqueryExpression(SimpleSelectStatement subquery) : base(ExpressionType.Subquery) { SelectStatement = subquery; }

		/// <summary>
		/// Each access builds a new predicate over this subquery.
		/// </summary>
		public Predicate Exists { get { return Predicate.Exists(this); } }
		public Predicate NotExists {get { return Predicate.NotExists(this); }}
	}

	/// <summary>
	/// Also implements Source, so a function call can be passed to From(Source, alias) as a row
	/// source.
	/// </summary>
	public class FunctionExpression : Expression, Source
	{
		public readonly string Name;
		public readonly ExpressionCollection Arguments;

		internal FunctionExpression(string name, params Expression[] args) : base(ExpressionType.Function)
		{
			Name = name;
			Arguments = new ExpressionCollection();
			// Arguments are copied into the collection in the order given; passing no arguments
			// leaves it empty.
			Arguments.AddRange(args);
		}

		/// <summary>
		/// Explicit interface implementation, so SourceType is visible only through a Source
		/// reference.
		/// </summary>
		SourceType Source.SourceType { get { return SourceType.Function; } }

		public override string ToString() { return base.ToString() + '(' + Name + ')'; }
	}

	public class ArithmeticExpression : Expression
	{
		public readonly Expression Expression1, Expression2;

		internal ArithmeticExpression(ExpressionType type, Expression expr1, Expression expr2) : base(type)
		{
			Expression1 = expr1;
			Expression2 = expr2;
		}

		public override string ToString() { return $"{base.ToString()}({Expression1},{Expression2})"; }
	}

	public class CastExpression : Expression
	{
		public readonly Expression Expression;
		private readonly System.Data.DbType _dbtype;

		internal CastExpression(Expression expr, System.Data.DbType type) : base(ExpressionType.Cast) 
		{ 
			Expression = expr;
			_dbtype = type;
		}

		public override string ToString() { return $"{base.ToString()}({Expression} as {_dbtype})"; }
		/// <summary>
		/// A cast reports its target type rather than the inner expression's type.
		/// </summary>
		public override System.Data.DbType DbType { get { return _dbtype; } }
	}
	
	public class PredicateExpression : Expression
	{
		public readonly Predicate Predicate;
		internal PredicateExpression(Predicate pred) : base(ExpressionType.Predicate) { Predicate = pred; }
		public override string ToString() { return base.ToString() + '(' + Predicate + ')'; }
		/// <summary>
		/// Always Boolean, whatever the predicate compares.
		/// </summary>
		public override System.Data.DbType DbType { get { return DbType.Boolean; } }
	}

	public class NullIfExpression : Expression
	{
		public readonly Expression Left, Right;
		internal NullIfExpression(Expression leftexpr, Expression rightexpr) : base(ExpressionType.NullIf) 
		{
			Left = leftexpr;
			Right = rightexpr;
		}

		public override string ToString() { return $"{base.ToString()}({Left},{Right})"; }
	}

	public class BlobHandleExpression : Expression
	{
		public readonly FromClause.Field BlobField;
		internal BlobHandleExpression(FromClause.Field blobfield) : base(ExpressionType.BlobHandle) { BlobField = blobfield; }
		public override string ToString() { return $"{base.ToString()}({BlobField})"; }
	}

	/// <summary>
	/// Has no operands; every instance is distinguished only by its ExpressionType.
	/// </summary>
	public class CurrentDateExpression : Expression
	{
		public CurrentDateExpression() : base(ExpressionType.CurrentDate) { }
	}

	public class FieldReferenceExpression : Expression
	{
		public readonly string Table, Column;

		public FieldReferenceExpression(string table, string column) : base(ExpressionType.FieldReference)
		{
			Table = table;
			Column = column;
		}

		/// <summary>
		/// ToString quotes the pair as 'table.column'; a null table shows as an empty string before
		/// the dot.
		/// </summary>
		public override string ToString() { return base.ToString() + "('" + Table + '.' + Column + "')"; }
	}
}
