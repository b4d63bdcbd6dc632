using System;

namespace ElviRa.Utility {
	public static class UnsupportedExtensions {
		/// <summary>
		/// Throws NotSupportedException naming the object's type; typed so a method can return it.
		/// </summary>
		public static T ThrowNotSupported<T>(this object source) {
			throw new NotSupportedException("Not supported by " + source.GetType().FullName);
		}
	}
}
