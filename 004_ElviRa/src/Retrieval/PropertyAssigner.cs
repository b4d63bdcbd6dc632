/*
 * Binds one property of T for mapping. The constructor builds, once, a setter, a getter and a
 * converter to the property's type. Set converts a value and then writes it, and Get reads the
 * property back as a string.
 */
using System;
using System.Reflection;
using ElviRa.Utility.Extensions;

namespace ElviRa.Retrieval {
    public class PropertyAssigner<T> {
        public string PropertyName { get; private set; }

        protected readonly Action<T, object> _set;
        protected readonly Func<object, object> _convert;
        protected readonly Func<T, object> _get;
        
        public PropertyAssigner(PropertyInfo propertyInfo) {
            PropertyName = propertyInfo.FullName();
            _set = propertyInfo.SetterDelegate<T, object>();
            _get = propertyInfo.GetterDelegate<T, object>();
            _convert = MapConversionHelper.GetTypeConversion(propertyInfo.PropertyType);
        }

        public void Set(T t, object value) {
            try {
                _set(t, _convert(value));
            } catch (Exception e) {
                // A failure in either conversion or the setter is rethrown with the property name,
                // keeping the original as the inner exception.
                throw new Exception("Cannot assign property " + PropertyName, e);
            }
        }

        public string Get(T t) {
            return _get(t).AsString();
        }
    }
}
