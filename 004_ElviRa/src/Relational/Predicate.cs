/*
 * Builds condition trees for the relational statements. The static factories choose the node class
 * by shape: LogicPredicate for groups, BinaryPredicate for two sides and UnaryPredicate for one.
 * Negation is carried in Polarity rather than in separate types, and the renderer reads it to wrap
 * the text in NOT. Is and IsNot pick the test from the type of the right-hand expression.
 */
using System;
using System.Collections.Generic;

namespace ElviRa.Relational
{
	public enum PredicateType { Constant, Expression, And, Or, Equal, LessThan, LessOrEqual, GreaterThan, GreaterOrEqual, In, Exists, IsNull }

	/// <summary>
	/// A condition. Polarity false negates it: NotEqual is Equal with polarity false, NotIn is In,
	/// NotExists is Exists, IsNotNull is IsNull and NotAnd is And.
	/// </summary>
	public class Predicate
	{
		public readonly PredicateType Type;
		/// <summary>
		/// False negates the predicate.
		/// </summary>
		public readonly bool Polarity;

		internal Predicate(PredicateType type, bool polarity)
		{
			Type = type;
			Polarity = polarity;
		}

		/// <summary>
		/// One shared instance serves every True() call; its fields are readonly, so callers cannot
		/// change it.
		/// </summary>
		private static readonly Predicate _true = new Predicate(PredicateType.Constant, true);

		public static Predicate True() { return _true; }

		public static LogicPredicate And(params Predicate[] terms) { return new LogicPredicate(PredicateType.And, true, terms); }
		public static LogicPredicate Or(params Predicate[] terms) { return new LogicPredicate(PredicateType.Or, true, terms); }
		/// <summary>
		/// NotAnd(a, b) holds unless both terms hold, rendering as NOT ((a AND b)).
		/// </summary>
		public static LogicPredicate NotAnd(params Predicate[] terms) { return new LogicPredicate(PredicateType.And, false, terms); }

		public static Predicate Equal(Expression left, Expression right) { return new BinaryPredicate(PredicateType.Equal, true, left, right); }
		public static Predicate NotEqual(Expression left, Expression right) { return new BinaryPredicate(PredicateType.Equal, false, left, right); }
		public static Predicate LessThan(Expression left, Expression right) { return new BinaryPredicate(PredicateType.LessThan, true, left, right); }
		public static Predicate LessOrEqual(Expression left, Expression right) { return new BinaryPredicate(PredicateType.LessOrEqual, true, left, right); }
		public static Predicate GreaterThan(Expression left, Expression right) { return new BinaryPredicate(PredicateType.GreaterThan, true, left, right); }
		public static Predicate GreaterOrEqual(Expression left, Expression right) { return new BinaryPredicate(PredicateType.GreaterOrEqual, true, left, right); }

		/// <summary>
		/// The right side is a list or a subquery.
		/// </summary>
		public static Predicate In(Expression left, Expression set) { return new BinaryPredicate(PredicateType.In, true, left, set); }
		public static Predicate NotIn(Expression left, Expression set) { return new BinaryPredicate(PredicateType.In, false, left, set); }

		public static Predicate Exists(SubqueryExpression subquery) { return new UnaryPredicate(PredicateType.Exists, true, subquery); }
		/// <summary>
		/// The select is wrapped in a subquery expression first, so either overload stores a
		/// SubqueryExpression.
		/// </summary>
		public static Predicate Exists(SimpleSelectStatement subquery) { return Exists(Expression.Subquery(subquery)); }
		public static Predicate NotExists(SubqueryExpression subquery) { return new UnaryPredicate(PredicateType.Exists, false, subquery); }
		public static Predicate NotExists(SimpleSelectStatement subquery) { return NotExists(Expression.Subquery(subquery)); }

		public static Predicate IsNull(Expression expr) { return new UnaryPredicate(PredicateType.IsNull, true, expr); }
		public static Predicate IsNotNull(Expression expr) { return new UnaryPredicate(PredicateType.IsNull, false, expr); }

		/// <summary>
		/// Null, a list or a single value: tests for null, membership or equality.
		/// </summary>
		public static Predicate Is(Expression left, Expression right)
		{
			// The choice depends on the node type, not on a value: a Null expression gives IS
			// NULL, a List expression gives IN, and anything else, such as a literal 5, gives =.
			if (right.Type == ExpressionType.Null)
				return IsNull(left);
			if (right.Type == ExpressionType.List)
				return In(left, right);
			return Equal(left, right);
		}

		/// <summary>
		/// Mirrors Is with polarity false: IS NOT NULL, NOT IN or not-equal.
		/// </summary>
		public static Predicate IsNot(Expression left, Expression right)
		{
			if (right.Type == ExpressionType.Null)
				return IsNotNull(left);
			if (right.Type == ExpressionType.List)
				return NotIn(left, right);
			return NotEqual(left, right);
		}

		/// <summary>
		/// Every bit set in mask is set in value.
		/// </summary>
		public static Predicate AllBitsSet(Expression value, Expression mask) { return Equal(Expression.BitwiseAnd(value, mask), mask); }

		/// <summary>
		/// A boolean-valued expression used as a condition: it holds when the value is not zero.
		/// </summary>
		public static Predicate OfExpression(Expression expr) { return new UnaryPredicate(PredicateType.Expression, true, expr); }

		/// <summary>
		/// Builds a new two-term Or and leaves this predicate unchanged.
		/// </summary>
		public LogicPredicate Or(Predicate other) { return Or(this, other); }

		/// <summary>
		/// Prints the type, with Not in front when negated: NotEqual gives "NotEqual" and NotIn
		/// gives "NotIn".
		/// </summary>
		public override string ToString() { return (Polarity ? "" : "Not") + Type; }
	}

	public class LogicPredicate : Predicate
	{
		public readonly IList<Predicate> Terms;

		internal LogicPredicate(PredicateType type, bool polarity, Predicate[] terms) : base(type, polarity)
		{
			// Copies the array, so later changes to the caller's array do not reach the predicate.
			// No terms is allowed and renders as the group's identity value.
			Terms = new List<Predicate>(terms);
		}
	}

	public class UnaryPredicate : Predicate
	{
		public readonly Expression Expression;

		internal UnaryPredicate(PredicateType type, bool polarity, Expression expr) : base(type, polarity)
		{
			Expression = expr;
		}
	}

	public class BinaryPredicate : Predicate
	{
		/// <summary>
		/// For In, Right is the list or subquery.
		/// </summary>
		public readonly Expression Left, Right;

		internal BinaryPredicate(PredicateType type, bool polarity, Expression left, Expression right) : base(type, polarity)
		{
			Left = left;
			Right = right;
		}
	}
}
