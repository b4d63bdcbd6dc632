/*
 * Exception for a failed property that names the entity reference and property and repeats the
 * inner message.
 */
using System;

namespace ElviRa.EntityStorage.Eson {
	public class PropertyParseException : EsonException {
		public PropertyParseException(object entityRef, string propertyName, Exception inner)
			: base(string.Format("Property parse failed on entity {0}; property {1}: {2}", entityRef, propertyName, inner.Message), inner) {}
	}
}
