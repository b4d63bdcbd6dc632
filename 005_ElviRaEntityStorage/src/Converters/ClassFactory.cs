/*
 * Supplies built-in converters for strings, Type values and nullable ints, plus two generator
 * contracts.
 */
using System;

using ElviRa.EntityStorage;
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Generator;

namespace ElviRa.EntityStorage.Converters {
	[Converter(typeof(string))]
	public class StringConverter : ConverterImpl<string> {
		protected override string From(string input) { return input; }
		protected override string To(string input) { return input; }
	}

	[Converter(typeof(Type))]
	public class TypeTypeConverter : ConverterImpl<Type> {
		/// <summary>
		/// Throws for an unknown name; To writes the assembly-qualified name so that the string
		/// resolves back to the same type.
		/// </summary>
		protected override Type From(string input) { return Type.GetType(input, true); }
		protected override string To(Type input) { return input.AssemblyQualifiedName; }
	}

	[Converter(typeof(int?))]
	public class NullableIntConverter : ConverterImpl<int?> {
		protected override int? From(string input) {
			// Example: null or "" gives null and "42" gives 42; the invariant culture keeps
			// parsing independent of locale.
			return String.IsNullOrEmpty(input) ? (int?)null : Int32.Parse(input, System.Globalization.CultureInfo.InvariantCulture);
		}
		protected override string To(int? input) {
			// A null value becomes a null string, not an empty one.
			return (input == null) ? null : input.Value.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
	}

}

namespace ElviRa.EntityStorage.Generator {
	public interface ITypeDefProvider {
		IEntitySpace EntitySpace { get; }
	}

	public interface IImplementationWriter {
		void Write(IEntitySpace space);
	}
}
