namespace System {
	/// <summary>
	/// An argument whose type the method does not take.
	/// </summary>
	public class ArgumentTypeException : ArgumentException {
		public ArgumentTypeException(object value)
			: base("Unexpected argument type: " + (value == null ? "null" : value.GetType().FullName)) { }

		public ArgumentTypeException(string paramName, string message) : base(message, paramName) { }

		public ArgumentTypeException(string message, Type actualType, string paramName) : base(message, paramName) { }
	}
}
