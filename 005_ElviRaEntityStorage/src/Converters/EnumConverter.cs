/*
 * Converts any enum type to and from text. Reading compares the input case-insensitively with each
 * member name and then with the names in that member's EnumAlternateAttribute, and the first match
 * in Enum.GetNames order wins. Writing uses the value's ToString. Failures in either direction are
 * rethrown as ConversionException with the original as the inner exception.
 */
using System;
using System.Reflection;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage.Converters {
	public class EnumAlternateAttribute : Attribute {
		public readonly string[] AlternateNames;
		
		public EnumAlternateAttribute(params string[] altnames) {
			AlternateNames = altnames;
		}
	}

	[Converter(typeof(Enum))]
	public class EnumConverter : IConverter {
		public object FromString(Type type, string input) {
			try {
				return _FromString(type, input);
			} catch (Exception e) {
				throw new ConversionException(string.Format("Cannot convert string '{0}' to type '{1}'", input, type.Name), e);
			}
		}

		private object _FromString(Type type, string input) {
			MemberInfo mem = null;

			foreach (string enumname in Enum.GetNames(type)) {
				// For example, input "CRIMSON" misses member Red by name but matches its alternate
				// "crimson", so Red is returned.
				if (string.Compare(enumname, input, true) == 0) {
					mem = type.GetMember(enumname)[0];
					break;
				}

				MemberInfo m = type.GetMember(enumname)[0];
				object[] attrs = m.GetCustomAttributes(typeof(EnumAlternateAttribute), false);

				if (attrs.Length > 0) {
					foreach (string s in ((EnumAlternateAttribute) attrs[0]).AlternateNames) {
						if (string.Compare(s, input, true) == 0) {
							mem = m;
							break;
						}
					}
				}

				if (mem != null) {
					break;
				}
			}
			
			if (mem == null) {
				throw new ArgumentException("No such enum value: " + type.Name + "." + input);
			}
			
			return Enum.Parse(type, mem.Name);
		}

		public string ToString(object input) {
			try {
				return input.ToString();
			} catch (Exception e) {
				throw new ConversionException("Cannot convert Enum to string", e);
			}
		}
	}
}
