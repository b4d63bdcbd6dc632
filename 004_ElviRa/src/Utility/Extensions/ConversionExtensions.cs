using System;
using System.Globalization;
using System.Text;
using Newtonsoft.Json;

namespace ElviRa.Utility.Extensions {
	public static class ConversionExtensions {
		/// <summary>
		/// The value's invariant-culture text; null and DBNull give null.
		/// </summary>
		public static string AsString(this object value) {
			return value == null || value is DBNull ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Text that parses back to the same double.
		/// </summary>
		public static string Serialize(this double value) {
			return value.ToString("R", CultureInfo.InvariantCulture);
		}

		public static byte[] ToJsonBytes<T>(this T value) {
			return Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value));
		}

		public static T FromJson<T>(this byte[] json) {
			return JsonConvert.DeserializeObject<T>(Encoding.UTF8.GetString(json));
		}
	}
}
