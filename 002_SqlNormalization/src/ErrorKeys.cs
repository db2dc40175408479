using System.Globalization;

namespace SqlNormalization
{
    /// <summary>
    /// Localized error messages.
    /// </summary>
    internal static class ErrorKeys
    {
        /// <summary>
        /// The language that the provider's translated messages are written in.
        /// </summary>
        internal static readonly string u = "ja";

        /// <summary>
        /// The resolver's text for the format in the current UI language, filled with the arguments.
        /// </summary>
        internal static string e(IStringResolver lang, string format, object[] args)
        {
            string text = lang == null ? format : lang.Localize(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, format);
            return StringHelper.Format(text, true, args);
        }

        /// <summary>
        /// An error of the module with the localized message.
        /// </summary>
        internal static CodedException P(IStringResolver lang, string module, string format, object[] args)
        {
            return new CodedException(module, e(lang, format, args));
        }
    }
}
