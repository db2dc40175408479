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
        internal static readonly string TranslationLanguage = "ja";

        /// <summary>
        /// The resolver's text for the format in the current UI language, filled with the arguments.
        /// </summary>
        internal static string Localize(IStringResolver lang, string format, object[] args)
        {
            string text = lang == null ? format : lang.Localize(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, format);
            return StringHelper.Format(text, true, args);
        }

        /// <summary>
        /// An error of the module with the localized message.
        /// </summary>
        internal static CodedException CreateException(IStringResolver lang, string module, string format, object[] args)
        {
            return new CodedException(module, Localize(lang, format, args));
        }
    }
}
