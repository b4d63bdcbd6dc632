/*
 * Small conversions: a cube TimeInterval to a Duration unit, and a string property read from an
 * assembly-level attribute of type T.
 */
using System;
using System.Reflection;
using static ElviRa.CubeQuery;

namespace ElviRa.Extensions {
    public static class VariousExtensions {
        public static Duration.Unit ToDurationUnit(this TimeInterval interval) {
            switch (interval) {
                case TimeInterval.Day:
                    return Duration.Unit.Days;
                case TimeInterval.Week:
                    return Duration.Unit.Weeks;
                case TimeInterval.Month:
                    return Duration.Unit.Months;
                // Any other interval falls back to days.
                default:
                    return Duration.Unit.Days;
            }
        }

        public static string GetAssemblyAttributeValue<T>(this string key) {
            string retval = string.Empty;
            Type type = typeof(T);
            // Only the executing assembly is searched; without the attribute the result is empty,
            // and key must name a string property of T.
            Attribute attribute = Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), type);

            retval = attribute == null ? string.Empty : (string)type.GetProperty(key).GetValue(attribute, null);

            return retval;
        }
    }
}
