using System;
using System.Collections.Generic;

namespace ElviRa.Relational
{
	public enum ExpressionType
	{
		Null, Literal, Variable, Field, FieldReference, RowCount, Predicate, Subquery, Function, List, Concatenation,
		Addition, Subtraction, Multiplication, Division, Modulo, BitwiseAnd, BitwiseOr, BitwiseNot,
		Count, Sum, Max, Min, Distinct, Cast, IfNull, NullIf, Switch, Case,
		DateDiff, DateAdd, DateValue, DayOfWeek, DateWithoutTime, CurrentDate, DataLength, Upper, BlobHandle
	}

	public enum DatePart { Day }

	public class ExpressionCollection : List<Expression> {}

	/// <summary>
	/// Hands out names that are unique within one generator: the base name and a running number.
	/// </summary>
	public class AliasGenerator
	{
		private int _next;

		private AliasGenerator() {}

		public static AliasGenerator Create() { return new AliasGenerator(); }

		public string Alias(string name) { return name + "_" + ++_next; }
	}
}
