/*
 * Wraps int, long, double, DateTime, string and bool in structs that also carry a NULL state, so
 * database values can be passed around without testing for DBNull at each use. Each struct can be
 * built from its typed value, from text and from an arbitrary object. The object constructors
 * treat null, DB.Null and any INullable reporting IsNull as NULL, then parse strings and convert
 * IConvertible values; Str instead takes Convert.ToString of anything else, and the others reject
 * other types with InvalidCastException. A NULL wrapper returns DB.Null from Value and an empty
 * string from ToString, while the strict accessors throw. Most IConvertible members route through
 * the boxed Value, so Convert can consume the wrappers and one wrapper can be fed into another's
 * object constructor.
 */
using System;
using System.Data.SqlTypes;
using ElviRa.Utility.Extensions;

namespace ElviRa
{
	/// <summary>
	/// Every struct here treats its default value as NULL, because the flag or field marking a
	/// value as present starts out false or null; new X() and default(X) therefore both mean NULL.
	/// </summary>
	public static class DB
	{
		private const string NullConversionMessage = "Cannot convert from NULL to non-NULL";
		private const string _UnknownConversionMessage = "Unsupported conversion from {0}";

		/// <summary>
		/// Puts the runtime type's full name into the message, e.g. a Guid gives "Unsupported
		/// conversion from System.Guid".
		/// </summary>
		private static string UnknownConversionMessage( object o ) {
			return string.Format(_UnknownConversionMessage, (null == o) ? "null" : o.GetType().FullName );
		}

		/// <summary>
		/// The single DBNull instance; the constructors compare against it by reference, and the
		/// Value properties return it for NULL.
		/// </summary>
		public static readonly DBNull Null = DBNull.Value;

		/// <summary>
		/// _value is read only when _notnull is set, so every NULL Int compares, hashes and prints
		/// the same way.
		/// </summary>
		public struct Int : INullable, IConvertible {
			readonly int _value;
			readonly bool _notnull;
			public Int(int i) {
				_value = i;
				_notnull = true;
			}
			public Int(int? i) {
				this = (i.HasValue) ? new Int(i.Value) : new Int();
			}
			/// <summary>
			/// Null or empty text gives NULL; anything else goes through int.Parse in the current
			/// culture, so whitespace-only or non-numeric text throws FormatException and too many
			/// digits throw OverflowException.
			/// </summary>
			public Int(string s) {
				if(null == s || s.Length == 0) {
					this = new Int();
					return;
				}
				this = new Int(int.Parse(s));
			}
			/// <summary>
			/// Checks run in a fixed order: NULL markers, then strings, then IConvertible values.
			/// The order matters because string and DBNull are both IConvertible yet need their own
			/// handling here.
			/// </summary>
			public Int(object o) {
				// The INullable test also catches NULL instances of these wrappers and of
				// System.Data.SqlTypes values such as SqlInt32.Null.
				if(null == o || (o == DB.Null) || (o is INullable && ((INullable)o).IsNull)) {
					this = new Int();
					return;
				}

				// Strings are parsed rather than handed to Convert so that an empty string yields
				// NULL instead of a FormatException.
				var s = o as string;
				if(null != s) {
					this = new Int(s);
					return;
				}

                var convertible = o as IConvertible;
                if (null != convertible ) {
                    // Convert.ToInt32 rounds fractional values to the nearest even integer, so 2.5
                    // becomes 2 and 3.5 becomes 4, and it throws OverflowException for a value
                    // such as 3000000000L.
                    this = new Int(Convert.ToInt32(o));
                    return;
                }

				throw new InvalidCastException(DB.UnknownConversionMessage(o));
			}
			public bool IsNull { get { return !_notnull; } }
			/// <summary>
			/// Either a boxed int or DBNull, both of which implement IConvertible, which the
			/// Generic cast below relies on.
			/// </summary>
			public object Value {
				get { return (!_notnull) ? DB.Null : (object)_value; }
			}
			/// <summary>
			/// Strict accessor: unlike Value and ToString, it refuses NULL with
			/// InvalidCastException.
			/// </summary>
			public int ToInt32() {
				if(!_notnull) { throw new InvalidCastException(DB.NullConversionMessage); }
				return _value;
			}
			/// <summary>
			/// NULL prints as empty text, which the string constructor reads back as NULL: new
			/// Int((int?)null).ToString() is "" and new Int("") is NULL again.
			/// </summary>
			public override string ToString() { return (!_notnull) ? string.Empty : _value.ToString(); }

			/// <summary>
			/// Conversions from int and int? cannot fail and are implicit; the string conversion
			/// and the conversion to int can throw and are explicit.
			/// </summary>
			public static implicit operator Int(int i) { return new Int(i); }
			public static implicit operator Int(int? i) { return new Int(i); }
			public static explicit operator Int(string s) { return new Int(s); }
			public static explicit operator int( Int x ) { return x.ToInt32(); }
			/// <summary>
			/// Converting to int? never throws: NULL becomes null.
			/// </summary>
			public static implicit operator Nullable<int>( Int x ) { return x._notnull ? new int?(x._value) : null; }

			/// <summary>
			/// Two NULLs are equal and NULL never equals a value, unlike SQL comparison, where NULL
			/// = NULL is unknown.
			/// </summary>
			public static bool operator ==(Int a,Int b) { return (!a._notnull) ? !b._notnull : (b._notnull && a._value == b._value); }
			public static bool operator !=(Int a,Int b) { return !(a == b); }
			/// <summary>
			/// The argument goes through the object constructor first, so new Int(5).Equals("5") is
			/// true, and a NULL Int equals both null and DB.Null.
			/// </summary>
			public override bool Equals(object other) { return (this == new Int(other)); }
			/// <summary>
			/// NULL hashes like DB.Null, keeping the rule that all NULLs are equal.
			/// </summary>
			public override int GetHashCode() { return _notnull ? _value.GetHashCode() : DB.Null.GetHashCode(); }

			/// <summary>
			/// When NULL this is DBNull, whose conversions throw InvalidCastException, so members
			/// such as ToBoolean or ToByte below fail on NULL rather than return a default.
			/// </summary>
			internal IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return (!_notnull) ? TypeCode.DBNull : TypeCode.Int32; }
			object IConvertible.ToType(Type conversionType, IFormatProvider provider) { return Convert.ChangeType(Generic, conversionType, provider); }
			bool IConvertible.ToBoolean(IFormatProvider provider) { return Generic.ToBoolean(provider); }
			sbyte IConvertible.ToSByte(IFormatProvider provider) { return Generic.ToSByte(provider); }
			short IConvertible.ToInt16(IFormatProvider provider) { return Generic.ToInt16(provider); }
			/// <summary>
			/// int, long, decimal and double use the strict accessor directly, since widening from
			/// int loses nothing; they throw on NULL like the rest.
			/// </summary>
			int IConvertible.ToInt32(IFormatProvider provider) { return ToInt32(); }
			long IConvertible.ToInt64(IFormatProvider provider) { return ToInt32(); }
			decimal IConvertible.ToDecimal(IFormatProvider provider) { return ToInt32(); }
			ushort IConvertible.ToUInt16(IFormatProvider provider) { return Generic.ToUInt16(provider); }
			byte IConvertible.ToByte(IFormatProvider provider) { return Generic.ToByte(provider); }
			uint IConvertible.ToUInt32(IFormatProvider provider) { return Generic.ToUInt32(provider); }
			ulong IConvertible.ToUInt64(IFormatProvider provider) { return Generic.ToUInt64(provider); }
			float IConvertible.ToSingle(IFormatProvider provider) { return Generic.ToSingle(provider); }
			double IConvertible.ToDouble(IFormatProvider provider) { return ToInt32(); }
			System.DateTime IConvertible.ToDateTime(IFormatProvider provider) { return Generic.ToDateTime(provider); }
			char IConvertible.ToChar(IFormatProvider provider) { return Generic.ToChar(provider); }
			string IConvertible.ToString(IFormatProvider provider) { return ToString(); }
		}

		/// <summary>
		/// Same design as Int with a long payload; here only ToInt64 and ToDecimal use the strict
		/// accessor, and the other numeric members go through Generic.
		/// </summary>
		public struct BigInt : INullable, IConvertible {
			readonly long _value;
			readonly bool _notnull;
			public BigInt(long i) {
				_value = i;
				_notnull = true;
			}
			public BigInt(long? i) {
				this = (i.HasValue) ? new BigInt(i.Value) : new BigInt();
			}
			public BigInt(string s) {
				if(null == s || s.Length == 0) {
					this = new BigInt();
					return;
				}
				this = new BigInt(long.Parse(s));
			}
			public BigInt(object o) {
				if(null == o || (o == DB.Null) || (o is INullable && ((INullable)o).IsNull)) {
					this = new BigInt();
					return;
				}

                if ( o is string s ) {
					this = new BigInt(s);
					return;
				}

                var convertible = o as IConvertible;
                if (null != convertible ) {
                    // Convert.ToInt64 also rounds halves to even, e.g. 2.5 gives 2.
                    this = new BigInt(Convert.ToInt64(o));
                    return;
                }

				throw new InvalidCastException(DB.UnknownConversionMessage(o));
			}
			public bool IsNull { get { return !_notnull; } }
			public object Value {
				get { return (!_notnull) ? DB.Null : (object)_value; }
			}
			public long ToInt64() {
				if(!_notnull) { throw new InvalidCastException(DB.NullConversionMessage); }
				return _value;
			}
			public override string ToString() { return (!_notnull) ? string.Empty : _value.ToString(); }

			public static implicit operator BigInt(long i) { return new BigInt(i); }
			public static implicit operator BigInt(long? i) { return new BigInt(i); }
			public static explicit operator BigInt(string s) { return new BigInt(s); }
			public static explicit operator long( BigInt x ) { return x.ToInt64(); }
			public static implicit operator Nullable<long>( BigInt x ) { return x._notnull ? new long?(x._value) : null; }

			public static bool operator ==(BigInt a,BigInt b) { return (!a._notnull) ? !b._notnull : (b._notnull && a._value == b._value); }
			public static bool operator !=(BigInt a,BigInt b) { return !(a == b); }
			public override bool Equals(object other) { return ( this == new BigInt(other) ); }
			public override int GetHashCode() { return _notnull ? _value.GetHashCode() : DB.Null.GetHashCode(); }

			private IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return _notnull ? TypeCode.Int64 : TypeCode.DBNull; }
			object IConvertible.ToType( Type conversionType, IFormatProvider provider ) { return Convert.ChangeType( Generic, conversionType, provider ); }
			bool IConvertible.ToBoolean( IFormatProvider provider ) { return Generic.ToBoolean( provider ); }
			sbyte IConvertible.ToSByte( IFormatProvider provider ) { return Generic.ToSByte( provider ); }
			short IConvertible.ToInt16( IFormatProvider provider ) { return Generic.ToInt16( provider ); }
			/// <summary>
			/// Narrowing the boxed long throws OverflowException for values outside int range, such
			/// as 5000000000.
			/// </summary>
			int IConvertible.ToInt32( IFormatProvider provider ) { return Generic.ToInt32( provider ); }
			long IConvertible.ToInt64( IFormatProvider provider ) { return ToInt64(); }
			decimal IConvertible.ToDecimal( IFormatProvider provider ) { return ToInt64(); }
			ushort IConvertible.ToUInt16( IFormatProvider provider ) { return Generic.ToUInt16( provider ); }
			byte IConvertible.ToByte( IFormatProvider provider ) { return Generic.ToByte( provider ); }
			uint IConvertible.ToUInt32( IFormatProvider provider ) { return Generic.ToUInt32( provider ); }
			ulong IConvertible.ToUInt64( IFormatProvider provider ) { return Generic.ToUInt64( provider ); }
			float IConvertible.ToSingle( IFormatProvider provider ) { return Generic.ToSingle( provider ); }
			double IConvertible.ToDouble( IFormatProvider provider ) { return Generic.ToDouble( provider ); }
			System.DateTime IConvertible.ToDateTime( IFormatProvider provider ) { return Generic.ToDateTime( provider ); }
			char IConvertible.ToChar( IFormatProvider provider ) { return Generic.ToChar( provider ); }
			string IConvertible.ToString( IFormatProvider provider ) { return ToString(); }
		}

		/// <summary>
		/// Equality is plain double ==, so a Real holding NaN does not equal even itself, while two
		/// NULLs are equal.
		/// </summary>
		public struct Real : INullable, IConvertible {
			readonly double _value;
			readonly bool _notnull;
			public Real(double d) {
				_value = d;
				_notnull = true;
			}
			public Real(double? d) {
				this = (d.HasValue) ? new Real(d.Value) : new Real();
			}
			public Real(string s) {
				if(null == s || s.Length == 0) {
					this = new Real();
					return;
				}
				// NumberStyles.Any in the current culture accepts signs, currency symbols, group
				// separators and exponents: under en-US "$1,234.5" gives 1234.5.
				this = new Real(double.Parse( s, System.Globalization.NumberStyles.Any ));
			}
			public Real(object o) {
				if(null == o || (o == DB.Null) || (o is INullable && ((INullable)o).IsNull)) {
					this = new Real();
					return;
				}

                if ( o is string ) {
					this = new Real((string)o);
					return;
				}

                var convertible = o as IConvertible;
                if (null != convertible) {
                    this = new Real(Convert.ToDouble(o));
                    return;
                }

				throw new InvalidCastException(DB.UnknownConversionMessage(o));
			}
			public bool IsNull { get { return !_notnull; } }
			public object Value {
				get { return (!_notnull) ? DB.Null : (object)_value; }
			}
			public double ToDouble() {
				if(!_notnull) { throw new InvalidCastException(DB.NullConversionMessage); }
				return _value;
			}
			/// <summary>
			/// The default "N" format adds group separators and rounds to the culture's default
			/// decimal digits: 1234.567 prints as "1,234.57" under en-US, and parsing that text
			/// back yields 1234.57, not the original value.
			/// </summary>
			public override string ToString() { return ToString(null); }
			/// <summary>
			/// A null or empty format also selects "N"; any other format string is passed to
			/// double.ToString unchanged.
			/// </summary>
			public string ToString(string format) { return (!_notnull) ? string.Empty : _value.ToString(string.IsNullOrEmpty(format) ? "N" : format); }

			public static implicit operator Real(double d) { return new Real(d); }
			public static implicit operator Real(double? d) { return new Real(d); }
			public static explicit operator Real(string s) { return new Real(s); }
			public static explicit operator double( Real x ) { return x.ToDouble(); }
			public static implicit operator Nullable<double>( Real x ) { return x._notnull ? new double?(x._value) : null; }

			public static bool operator ==(Real a,Real b) { return (!a._notnull) ? !b._notnull : (b._notnull && a._value == b._value); }
			public static bool operator !=(Real a,Real b) { return !(a == b); }
			/// <summary>
			/// new Real(2.0).Equals(2) is true because the object constructor turns the int into
			/// 2.0.
			/// </summary>
			public override bool Equals(object other) { return ( this == new Real(other) ); }
			public override int GetHashCode() { return _notnull ? _value.GetHashCode() : DB.Null.GetHashCode(); }

			private IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return (!_notnull) ? TypeCode.DBNull : TypeCode.Double; }
			object IConvertible.ToType( Type conversionType, IFormatProvider provider ) { return Convert.ChangeType( Generic, conversionType, provider ); }
			bool IConvertible.ToBoolean( IFormatProvider provider ) { return Generic.ToBoolean( provider ); }
			sbyte IConvertible.ToSByte( IFormatProvider provider ) { return Generic.ToSByte( provider ); }
			short IConvertible.ToInt16( IFormatProvider provider ) { return Generic.ToInt16( provider ); }
			/// <summary>
			/// The narrowing members convert the boxed double under Convert's rules, so ToInt32
			/// rounds halves to even and out-of-range values throw OverflowException.
			/// </summary>
			int IConvertible.ToInt32( IFormatProvider provider ) { return Generic.ToInt32( provider ); }
			long IConvertible.ToInt64( IFormatProvider provider ) { return Generic.ToInt64( provider ); }
			decimal IConvertible.ToDecimal( IFormatProvider provider ) { return Generic.ToDecimal( provider ); }
			ushort IConvertible.ToUInt16( IFormatProvider provider ) { return Generic.ToUInt16( provider ); }
			byte IConvertible.ToByte( IFormatProvider provider ) { return Generic.ToByte( provider ); }
			uint IConvertible.ToUInt32( IFormatProvider provider ) { return Generic.ToUInt32( provider ); }
			ulong IConvertible.ToUInt64( IFormatProvider provider ) { return Generic.ToUInt64( provider ); }
			float IConvertible.ToSingle( IFormatProvider provider ) { return Generic.ToSingle( provider ); }
			double IConvertible.ToDouble( IFormatProvider provider ) { return ToDouble(); }
			System.DateTime IConvertible.ToDateTime( IFormatProvider provider ) { return Generic.ToDateTime( provider ); }
			char IConvertible.ToChar( IFormatProvider provider ) { return Generic.ToChar( provider ); }
			string IConvertible.ToString( IFormatProvider provider ) { return ToString(); }
		}

		/// <summary>
		/// Nullable System.DateTime that refuses Local-kind values, so a stored value has Utc or
		/// Unspecified kind.
		/// </summary>
		public struct DateTime : INullable, IConvertible {
			readonly System.DateTime _value;
			readonly bool _notnull;
			public DateTime(System.DateTime d) {
				// Every other constructor and the implicit conversion delegate here, so all
				// inherit this check: System.DateTime.Now is rejected, System.DateTime.UtcNow is
				// accepted.
				if(d.Kind == DateTimeKind.Local) {
					throw new ArgumentOutOfRangeException("d", "cannot be Local");
				}
				_value = d;
				_notnull = true;
			}
			public DateTime(System.DateTime? d) {
				this = (d.HasValue) ? new DateTime(d.Value) : new DateTime();
			}
			public DateTime(string s) {
				if(null == s || s.Length == 0) {
					this = new DateTime();
					return;
				}
				// Text is read by Parse below, then passes the same Local-kind check.
				this = new DateTime(Parse(s));
			}
			public DateTime(object o) {
                var iNullable = o as INullable;
                if ((null == o) || (o == DB.Null) || (null != iNullable && iNullable.IsNull)) {
					this = new DateTime();
					return;
				}
                else if ( o is string s ) {
					this = new DateTime(s);
					return;
				}
                else if ( o is string[] a ) {
					this = new DateTime(a[ 0 ]);
					return;
				}

                var convertible = o as IConvertible;
                if (null != convertible) {
                    // Convert.ToDateTime returns a boxed System.DateTime as is, so a Local one
                    // still throws ArgumentOutOfRangeException in the main constructor; numbers
                    // throw InvalidCastException.
                    this = new DateTime(Convert.ToDateTime(o));
                    return;
                }

                throw new InvalidCastException(DB.UnknownConversionMessage(o));
			}
			public bool IsNull { get { return !_notnull; } }
			public object Value {
				get { return (!_notnull) ? DB.Null : (object)_value; }
			}
			public System.DateTime ToDateTime() {
				if(!_notnull) { throw new InvalidCastException(DB.NullConversionMessage); }
				return _value;
			}
			public override string ToString() {
				return (!_notnull) ? string.Empty : DateTime.Format(_value);
			}
			/// <summary>
			/// Formats a shifted copy, where a negative count moves back; AddDays returns a new
			/// value, so the stored one is unchanged.
			/// </summary>
			public string ToString(int addDays) {
				return (!_notnull) ? string.Empty : DateTime.Format(_value.AddDays(addDays));
			}

			/// <summary>
			/// A value at exactly midnight uses the short date pattern "d", and any other time uses
			/// "g", which shows hours and minutes but no seconds, so a value 30 seconds past
			/// midnight prints as 00:00 with a date, all in the current culture.
			/// </summary>
			private static string Format(System.DateTime d) { return d.ToString((d.TimeOfDay == TimeSpan.Zero) ? "d" : "g"); }
			/// <summary>
			/// Uses the current culture with AdjustToUniversal, so text carrying a zone offset is
			/// shifted to UTC before the constructor's kind check.
			/// </summary>
			private static System.DateTime Parse(string s) { return System.DateTime.Parse(s, null, System.Globalization.DateTimeStyles.AdjustToUniversal); }

			public static implicit operator DateTime( System.DateTime d ) { return new DateTime( d ); }
			public static implicit operator DateTime(System.DateTime? d) { return new DateTime(d); }
			public static explicit operator DateTime(string s) { return new DateTime(s); }
			public static explicit operator System.DateTime( DateTime x ) { return x.ToDateTime(); }
			public static implicit operator Nullable<System.DateTime>( DateTime x ) { return x._notnull ? new System.DateTime?(x._value) : null; }

			/// <summary>
			/// System.DateTime == compares ticks only, so a Utc and an Unspecified value with the
			/// same clock reading are equal.
			/// </summary>
			public static bool operator ==(DateTime a,DateTime b) { return (!a._notnull) ? !b._notnull : (b._notnull && a._value == b._value); }
			public static bool operator !=(DateTime a,DateTime b) { return !(a == b); }
			public override bool Equals(object other) { return this == new DateTime( other ); }
			public override int GetHashCode() { return _notnull ? _value.GetHashCode() : DB.Null.GetHashCode(); }

			private IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return (!_notnull) ? TypeCode.DBNull : TypeCode.DateTime; }
			object IConvertible.ToType(Type conversionType, IFormatProvider provider) { return Convert.ChangeType(Generic, conversionType, provider); }
			bool IConvertible.ToBoolean(IFormatProvider provider) { return Generic.ToBoolean(provider); }
			sbyte IConvertible.ToSByte(IFormatProvider provider) { return Generic.ToSByte(provider); }
			short IConvertible.ToInt16(IFormatProvider provider) { return Generic.ToInt16(provider); }
			int IConvertible.ToInt32(IFormatProvider provider) { return Generic.ToInt32(provider); }
			long IConvertible.ToInt64(IFormatProvider provider) { return Generic.ToInt32(provider); }
			decimal IConvertible.ToDecimal(IFormatProvider provider) { return Generic.ToInt32(provider); }
			ushort IConvertible.ToUInt16(IFormatProvider provider) { return Generic.ToUInt16(provider); }
			byte IConvertible.ToByte(IFormatProvider provider) { return Generic.ToByte(provider); }
			uint IConvertible.ToUInt32(IFormatProvider provider) { return Generic.ToUInt32(provider); }
			ulong IConvertible.ToUInt64(IFormatProvider provider) { return Generic.ToUInt64(provider); }
			float IConvertible.ToSingle(IFormatProvider provider) { return Generic.ToSingle(provider); }
			double IConvertible.ToDouble(IFormatProvider provider) { return Generic.ToInt32(provider); }
			/// <summary>
			/// Only ToDateTime bypasses Generic; the other members convert the boxed
			/// System.DateTime.
			/// </summary>
			System.DateTime IConvertible.ToDateTime(IFormatProvider provider) { return this.ToDateTime(); }
			char IConvertible.ToChar(IFormatProvider provider) { return Generic.ToChar(provider); }
			string IConvertible.ToString(IFormatProvider provider) { return ToString(); }

			/// <summary>
			/// Min and Max yield NULL when either side is NULL; for equal values the strict
			/// comparison fails, so b is returned.
			/// </summary>
			public static DateTime Min( DateTime a, DateTime b ) { return (a.IsNull || b.IsNull) ? new DateTime() : (a.ToDateTime() < b.ToDateTime()) ? a : b; }
			public static DateTime Max( DateTime a, DateTime b ) { return (a.IsNull || b.IsNull) ? new DateTime() : (a.ToDateTime() > b.ToDateTime()) ? a : b; }
		}

		/// <summary>
		/// There is no separate flag: a null _value is the NULL state, so default(Str) is NULL.
		/// </summary>
		public struct Str : INullable, IConvertible {
			readonly string _value;
			public Str(string s) {
				_value = s;
				// Whitespace is trimmed from both ends, and text left empty becomes NULL: "  " and
				// "" both give NULL, " ab " gives "ab".
				if(null != _value) {
					_value = _value.Trim();
					if(_value.Length == 0) {
						_value = null;
					}
				}
			}
			/// <summary>
			/// Unlike the other wrappers this does not reject unknown types: any non-NULL object
			/// becomes text through Convert.ToString, so 42 gives "42" and an Int holding 7 gives
			/// "7".
			/// </summary>
			public Str(object o) {
				if(null == o || (o == DB.Null) || (o is INullable && ((INullable)o).IsNull)) {
					this = new Str();
					return;
				}
				this = new Str(Convert.ToString( o ));
			}
			public bool IsNull { get { return (null == _value); } }
			public object Value {
				get { return IsNull ? DB.Null : (object)_value; }
			}
			public override string ToString() { return IsNull ? string.Empty : _value; }

			public static implicit operator Str( string s ) { return new Str( s ); }
			/// <summary>
			/// NULL becomes "", so assigning a Str to a string never yields null.
			/// </summary>
			public static implicit operator string( Str x ) { return x.ToString(); }

			/// <summary>
			/// Compares the trimmed strings ordinally and case-sensitively; two NULLs are equal
			/// because both hold null, and " x" equals "x".
			/// </summary>
			public static bool operator ==(Str a,Str b) { return (a._value == b._value); }
			public static bool operator !=(Str a,Str b) { return (a._value != b._value); }
			/// <summary>
			/// Str("5").Equals(5) is true because the int becomes the text "5".
			/// </summary>
			public override bool Equals(object other) { return (this == new Str(other)); }
			public override int GetHashCode() { return IsNull ? DB.Null.GetHashCode() : _value.GetHashCode(); }

			private IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return IsNull ? TypeCode.DBNull : TypeCode.String; }
			object IConvertible.ToType(Type conversionType, IFormatProvider provider) { return Convert.ChangeType(Generic, conversionType, provider); }
			bool IConvertible.ToBoolean(IFormatProvider provider) { return Generic.ToBoolean(provider); }
			sbyte IConvertible.ToSByte(IFormatProvider provider) { return Generic.ToSByte(provider); }
			short IConvertible.ToInt16(IFormatProvider provider) { return Generic.ToInt16(provider); }
			/// <summary>
			/// Numeric members parse the stored text, e.g. "12" gives 12, while non-numeric text
			/// throws FormatException.
			/// </summary>
			int IConvertible.ToInt32(IFormatProvider provider) { return Generic.ToInt32(provider); }
			long IConvertible.ToInt64(IFormatProvider provider) { return Generic.ToInt64(provider); }
			decimal IConvertible.ToDecimal(IFormatProvider provider) { return Generic.ToDecimal(provider); }
			ushort IConvertible.ToUInt16(IFormatProvider provider) { return Generic.ToUInt16(provider); }
			byte IConvertible.ToByte(IFormatProvider provider) { return Generic.ToByte(provider); }
			uint IConvertible.ToUInt32(IFormatProvider provider) { return Generic.ToUInt32(provider); }
			ulong IConvertible.ToUInt64(IFormatProvider provider) { return Generic.ToUInt64(provider); }
			float IConvertible.ToSingle(IFormatProvider provider) { return Generic.ToSingle(provider); }
			double IConvertible.ToDouble(IFormatProvider provider) { return Generic.ToDouble(provider); }
			System.DateTime IConvertible.ToDateTime(IFormatProvider provider) { return Generic.ToDateTime(provider); }
			char IConvertible.ToChar(IFormatProvider provider) { return Generic.ToChar(provider); }
			string IConvertible.ToString(IFormatProvider provider) { return ToString(); }

		}

		/// <summary>
		/// The bool? field's missing value is the NULL state.
		/// </summary>
		public struct Bit : INullable, IConvertible {
			readonly bool? _value;

			public Bit(bool b) {
				_value = b;
			}
			public Bit(bool? b) {
				_value = b;
			}
			/// <summary>
			/// "0" and "1" are tested before the boolean words; any other text goes to bool.Parse,
			/// which takes "True" or "False" in any letter case with surrounding whitespace, so "
			/// true " gives true while "yes" or " 1" throws FormatException.
			/// </summary>
			public Bit(string s) {
				if(null == s || s.Length == 0) {
					this = new Bit();
					return;
				}
				if(s == "0" || s.EqualsIgnoringCase( bool.FalseString )) {
					this = new Bit(false);
					return;
				} else if(s == "1" || s.EqualsIgnoringCase( bool.TrueString )) {
					this = new Bit(true);
					return;
				}
				this = new Bit(bool.Parse(s));
			}
			public Bit(object o) {
				if(null == o || (o == DB.Null) || (o is INullable && ((INullable)o).IsNull)) {
					this = new Bit();
					return;
				}

                if ( o is string s ) {
					this = new Bit( s );
					return;
				}

                var convertible = o as IConvertible;
                if (null != convertible ) {
                    // Convert.ToBoolean maps any non-zero number to true, so 2 and -1 give true
                    // and 0 gives false.
                    this = new Bit(Convert.ToBoolean(o));
                    return;
                }

				throw new InvalidCastException(DB.UnknownConversionMessage(o));
			}

			public bool IsNull { get { return (!_value.HasValue); } }
			public object Value {
				get { return (!_value.HasValue) ? DB.Null : (object)_value.Value; }
			}
			/// <summary>
			/// NULL counts as false here, so a condition needs no separate IsNull test.
			/// </summary>
			public bool HasValueAndIsTrue {
				get { return _value.HasValue && _value.Value; }
			}

			public bool ToBoolean() {
				if(!_value.HasValue) { throw new InvalidCastException(DB.NullConversionMessage); }
				return _value.Value;
			}
			/// <summary>
			/// A value prints as "True" or "False", which the string constructor reads back.
			/// </summary>
			public override string ToString() { return (!_value.HasValue) ? string.Empty : _value.ToString(); }

			public static implicit operator Bit(bool b) { return new Bit(b); }
			public static implicit operator Bit(bool? b) { return new Bit(b); }
			public static explicit operator Bit(string s) { return new Bit(s); }
			public static explicit operator bool( Bit x ) { return x.ToBoolean(); }
			public static implicit operator Nullable<bool>( Bit x ) { return x._value; }

			/// <summary>
			/// Once both sides are known to hold a value, GetValueOrDefault yields the actual bools
			/// without the throwing Value property.
			/// </summary>
			public static bool operator ==(Bit a,Bit b) { return (!a._value.HasValue) ? !b._value.HasValue : (b._value.HasValue && a._value.GetValueOrDefault() == b._value.GetValueOrDefault()); }
			public static bool operator !=(Bit a,Bit b) { return !(a == b); }
			public override bool Equals(object other) { return this == new Bit( other ); }
			public override int GetHashCode() { return (_value.HasValue) ? _value.GetHashCode() : DB.Null.GetHashCode(); }

			internal IConvertible Generic { get { return (IConvertible)Value; } }
			TypeCode IConvertible.GetTypeCode() { return (!_value.HasValue) ? TypeCode.DBNull : TypeCode.Boolean; }
			object IConvertible.ToType(Type conversionType, IFormatProvider provider) { return Convert.ChangeType(Generic, conversionType, provider); }
			bool IConvertible.ToBoolean( IFormatProvider provider ) { return ToBoolean(); }
			sbyte IConvertible.ToSByte( IFormatProvider provider ) { return Generic.ToSByte( provider ); }
			short IConvertible.ToInt16( IFormatProvider provider ) { return Generic.ToInt16( provider ); }
			int IConvertible.ToInt32( IFormatProvider provider ) { return Generic.ToInt32( provider ); }
			long IConvertible.ToInt64( IFormatProvider provider ) { return Generic.ToInt64( provider ); }
			decimal IConvertible.ToDecimal( IFormatProvider provider ) { return Generic.ToDecimal( provider ); }
			ushort IConvertible.ToUInt16( IFormatProvider provider ) { return Generic.ToUInt16( provider ); }
			byte IConvertible.ToByte( IFormatProvider provider ) { return Generic.ToByte( provider ); }
			uint IConvertible.ToUInt32( IFormatProvider provider ) { return Generic.ToUInt32( provider ); }
			ulong IConvertible.ToUInt64( IFormatProvider provider ) { return Generic.ToUInt64( provider ); }
			float IConvertible.ToSingle( IFormatProvider provider ) { return Generic.ToSingle( provider ); }
			double IConvertible.ToDouble( IFormatProvider provider ) { return Generic.ToDouble( provider ); }
			System.DateTime IConvertible.ToDateTime( IFormatProvider provider ) { return Generic.ToDateTime( provider ); }
			/// <summary>
			/// Maps true to '1' and false to '0', the digits the string constructor accepts, and
			/// throws on NULL instead of delegating to bool, whose own char conversion throws for
			/// any value.
			/// </summary>
			char IConvertible.ToChar( IFormatProvider provider ) { return _value.HasValue ? (_value.Value ? '1' : '0') : throw new InvalidCastException( DB.NullConversionMessage ); }
			string IConvertible.ToString( IFormatProvider provider ) { return ToString(); }
		}
	}

	public static class NullExtensions {
		/// <summary>
		/// Returns the fallback for null or DB.Null, otherwise casts; the cast unboxes, so a boxed
		/// value must be exactly T: a boxed int with T = long throws InvalidCastException.
		/// </summary>
		public static T IfNull<T>( this object subject, T isNull ) {
			return (null == subject || subject == DB.Null) ? isNull : (T)subject;
		}
	}
}
