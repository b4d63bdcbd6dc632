using System;
using System.Linq.Expressions;
using System.Reflection;

namespace ElviRa.Utility.Extensions {
	public static class ReflectionExtensions {
		public static string FullName(this PropertyInfo property) {
			return property.DeclaringType.FullName + "." + property.Name;
		}

		/// <summary>
		/// A compiled getter for the property of a T, its value converted to R.
		/// </summary>
		public static Func<T, R> GetterDelegate<T, R>(this PropertyInfo property) {
			ParameterExpression target = Expression.Parameter(typeof(T), "target");
			Expression get = Expression.Property(Expression.Convert(target, property.DeclaringType), property);
			return Expression.Lambda<Func<T, R>>(Expression.Convert(get, typeof(R)), target).Compile();
		}

		/// <summary>
		/// A compiled setter for the property of a T, taking a V converted to the property's type.
		/// </summary>
		public static Action<T, V> SetterDelegate<T, V>(this PropertyInfo property) {
			ParameterExpression target = Expression.Parameter(typeof(T), "target");
			ParameterExpression value = Expression.Parameter(typeof(V), "value");
			Expression set = Expression.Assign(
				Expression.Property(Expression.Convert(target, property.DeclaringType), property),
				Expression.Convert(value, property.PropertyType));
			return Expression.Lambda<Action<T, V>>(set, target, value).Compile();
		}
	}
}
