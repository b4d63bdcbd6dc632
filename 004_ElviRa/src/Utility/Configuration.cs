/*
 * Reads appSettings through ConfigurationManager; each typed getter goes through GetString, so
 * empty values count as absent. Present values are trimmed and parsed, and text that does not
 * parse throws instead of giving the default.
 */
using System;
using System.Configuration;
using System.Globalization;

namespace ElviRa.Utility {
	/// <summary>
	/// Typed reads of the application's appSettings; a key that is absent or blank gives the default.
	/// </summary>
	public static class Configuration {
		public static string GetString(string key, string defaultValue) {
			string value = ConfigurationManager.AppSettings[key];
			return string.IsNullOrEmpty(value) ? defaultValue : value;
		}

		public static bool GetBool(string key, bool defaultValue) {
			string value = GetString(key, null);
			return value == null ? defaultValue : bool.Parse(value.Trim());
		}

		public static int GetInt(string key, int defaultValue) {
			string value = GetString(key, null);
			// Invariant culture, so the locale does not change how numbers read.
			return value == null ? defaultValue : int.Parse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture);
		}

		public static T GetEnum<T>(string key, T defaultValue) where T : struct {
			string value = GetString(key, null);
			// Names match ignoring case, and numeric text is also accepted.
			return value == null ? defaultValue : (T)Enum.Parse(typeof(T), value.Trim(), true);
		}
	}
}
