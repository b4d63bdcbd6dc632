using ElviRa.Localization;

namespace ElviRa.Localization {
    /// <summary>
    /// <para>This class should be used in the SDK wherever a string is returned that may need localization of it's content.
    /// Classes explicitly returning a AldeRexizableString should provide documentation on whether the string requires
    /// localization.</para>
    /// <para>Currently, the SDK only uses this to distinguish between strings from the database and fixed strings that should
    /// be localized when displayed.</para>
    /// </summary>
    public class AldeRexizableString {

        private readonly  string _value;
        private readonly bool _needsLocalization;

        /// <summary>
        /// Factory method for creating a JALVERIA string that originates from a database and does not need localization.
        /// Examples: names of Members, Status values,
        /// </summary>
        /// <param name="value">the string value</param>
        /// <returns>AldeRexizableString with the input value</returns>

        public static AldeRexizableString CreateFromDatabaseString(string value) {
            return new AldeRexizableString(value, false);
        }

        /// <summary>
        /// Factory method for creating a JALVERIA string that originates from code/SDK/database and needs localization before display.
        /// Examples of strings that can be localized: static messages, exceptions
        /// </summary>
        /// <param name="value">the string value</param>
        /// <returns>AldeRexizableString with the input value</returns>
        public static AldeRexizableString Create(string value) {
            return new AldeRexizableString(value, true);
        }

        private AldeRexizableString(string value, bool needsLocalization) {
            _value = value;
            _needsLocalization = needsLocalization;
        }

        /// <summary>
        /// Returns the value of this string. Solely provided for ease of display/debug/log statements.
        /// If this class requires localization, then the resulting string will be wrapped in [ ] to indicate
        /// that it needs localization.  This method should only be used in logs and exceptions where the value won't
        /// be displayed directly to an end user.  To actually get a localized string of the value, you must use the
        /// ToString(ILocalizerResolver) method overload below.
        /// </summary>
        /// <returns>the string representation of the value </returns>
        public override string ToString() {
            if(!_needsLocalization) {
                return _value;
            }
            return string.Format("[{0}]",_value);
        }

        /// <summary>
        /// This is the method that will return a string value that is localized when this string needs localization.
        /// </summary>
        /// <param name="localizer">Implementation of a localizor that will resolve the value to a string</param>
        /// <returns>a localized string based on the value</returns>
        public string ToString(ILocalizerResolver localizer) {
            if(!_needsLocalization) {
                return _value;
            }
            return localizer.Resolve(_value);
        }
    }
}
