/*
 * Converts values to and from strings through converter classes found by reflection. Every class
 * carrying ConverterAttribute is instantiated once and keyed by the type it names, and the table
 * is built on first use. Lookups walk from the value's type up through its base classes, and
 * failures surface as ConversionException.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using ElviRa.EntityStorage.Generator;

namespace ElviRa.EntityStorage.Conversion {

	[AttributeUsage(AttributeTargets.Class)]
	public class ConverterAttribute : Attribute {
		public readonly Type ConvertedType;

		public ConverterAttribute(Type convertedType) {
			ConvertedType = convertedType;
		}
	}

	/// <summary>
	/// The type parameter is named Type and hides System.Type inside this class, which is why the
	/// interface method spells System.Type out.
	/// </summary>
	public abstract class ConverterImpl<Type> : IConverter {
		protected abstract Type From(string input);
		public object FromString(System.Type type, string input) {
			try {
				return From(input);
			} catch(Exception e) {
				throw new ConversionException("Cannot convert string '" + input + "' to type '" + typeof(Type).Name + "'", e);
			}
		}
		protected abstract string To(Type input);
		public string ToString(object input) {
			try {
				return To((Type)input);
			} catch(Exception e) {
				throw new ConversionException("Cannot convert " + typeof(Type).Name + " to string", e);
			}
		}

	}

	public class TypeConverter : ITypeConverter {
		private IDictionary<Type, IConverter> _map;
		private List<Assembly> _assemblies;

		public TypeConverter(Assembly assembly) {
			_assemblies = new List<Assembly>();
			_assemblies.Add(Assembly.GetExecutingAssembly());
			_assemblies.Add(assembly);
		}

		public TypeConverter(List<Assembly> assemblies) {
			_assemblies = new List<Assembly>();
			// Copies the caller's list; this assembly is scanned first, so the caller's converters can override the built-ins.
			_assemblies.Add(Assembly.GetExecutingAssembly());
			_assemblies.AddRange(assemblies);
		}

		private IDictionary<Type, IConverter> Map {
			get {
				if(_map == null) {
					// The field is checked again under the lock so that concurrent first calls
					// build the table only once; if a scan throws, the field stays null and the
					// next call retries.
					lock(this) {
						if(_map == null) {
							IDictionary<Type, IConverter> map = new Dictionary<Type, IConverter>();
							foreach (Assembly assembly in _assemblies) {
								LoadTypeMap(assembly, map);
							}

							_map = map;
						}
					}
				}

				return _map;
			}
		}

		private void LoadTypeMap(Assembly assembly, IDictionary<Type, IConverter> map) {
			Type[] types = assembly.GetTypes();
			foreach(Type type in types) {
				// Inherit is false, so a subclass of a converter is registered only if it carries
				// its own attribute.
				object[] attribs = type.GetCustomAttributes(typeof(ConverterAttribute), false);
				if(attribs.Length > 0) {
					ConverterAttribute attrib = (ConverterAttribute)attribs[0];
					Type convertedType = attrib.ConvertedType;
					// Indexer assignment is used instead of Add, so a duplicate registration
					// silently replaces the earlier one rather than throwing.
					map[convertedType] = CreateConverter(type);
				}
			}
		}

		protected virtual IConverter CreateConverter(Type converterType) {
			// The converter class needs a public parameterless constructor, and the one instance
			// is shared by all conversions of its type.
			return (IConverter)Activator.CreateInstance(converterType);
		}

		public object FromString(string input, Type toType) {
			try {
				// Example: with a converter only for Base and toType Derived, Derived misses, Base
				// hits, and that converter receives Derived. Interfaces are not walked.
				for(Type curr=toType;curr != null;curr = curr.BaseType) {
					if(Map.ContainsKey(curr)) {
						return Map[curr].FromString(toType, input);
					}
				}

				throw new KeyNotFoundException(toType.FullName + " and base types not found in type-map");
			} catch(Exception e) {
				// Converter errors arrive already wrapped, so they end up nested one level deeper.
				throw new ConversionException(toType.Name + " cannot be converted from string", e);
			}
		}

		public string ToString(object input) {
			try {
				// A null input throws here, and the catch reports it as a conversion error.
				for(Type curr = input.GetType(); curr != null; curr = curr.BaseType) {
					if(Map.ContainsKey(curr)) {
						return Map[curr].ToString(input);
					}
				}

				throw new KeyNotFoundException(input.GetType().FullName + " and base types not found in type-map");
			} catch(Exception e) {
				throw new ConversionException((input == null ? "null" : input.GetType().Name) + " cannot be converted to string", e);
			}
		}
	}

	public class ConversionException : EntityException {
		public ConversionException() {}
		public ConversionException(string message) : base(message) {}
		public ConversionException(string message, Exception innerException) : base(message, innerException) {}
	}
}
