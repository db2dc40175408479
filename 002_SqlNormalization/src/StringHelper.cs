using System;
using System.Globalization;
using System.Text;

namespace SqlNormalization
{
    /// <summary>
    /// String and byte helpers of the provider, with the members that the files in the build call.
    /// </summary>
    internal static class StringHelper
    {
        public static bool IsNullOrEmpty(string value)
        {
            return string.IsNullOrEmpty(value);
        }

        /// <summary>
        /// Keys and names are matched without regard to case.
        /// </summary>
        public static bool IsKeyMatch(string left, string right)
        {
            return string.Equals(left, right, StringComparison.OrdinalIgnoreCase);
        }

        public static string NullToEmpty(string value, string defaultValue)
        {
            return value ?? defaultValue;
        }

        /// <summary>
        /// Formats with the current culture for messages, and with the invariant culture otherwise.
        /// </summary>
        public static string Format(string format, bool message, params object[] args)
        {
            if (args == null || args.Length == 0) return format;
            return string.Format(message ? CultureInfo.CurrentCulture : CultureInfo.InvariantCulture, format, args);
        }

        /// <summary>
        /// A null or empty text gives the default; text that is no integer throws.
        /// </summary>
        public static int ParseInt(string text, int defaultValue)
        {
            if (string.IsNullOrEmpty(text)) return defaultValue;
            int value;
            if (!int.TryParse(text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value))
                throw new CodedException("FormatException", "Invalid integer value: " + text);
            return value;
        }

        /// <summary>
        /// Error codes are shown in hex with their group in the high 16 bits, e.g. 0x00030004.
        /// </summary>
        public static string FormatHexCode(int value, bool upperCase)
        {
            return "0x" + value.ToString(upperCase ? "X8" : "x8", CultureInfo.InvariantCulture);
        }

        public static string GetMessage(Exception ex)
        {
            return string.IsNullOrEmpty(ex.Message) ? ex.GetType().FullName : ex.Message;
        }

        /// <summary>
        /// Puts a multi-line value on one line.
        /// </summary>
        public static string ToBase64(string value)
        {
            return Convert.ToBase64String(pe(value));
        }

        public static byte[] pe(string value)
        {
            return Encoding.UTF8.GetBytes(value);
        }

        public static string pc(byte[] value)
        {
            return Encoding.UTF8.GetString(value);
        }

        public static string ToHexString(byte[] data)
        {
            StringBuilder sb = new StringBuilder(data.Length * 2);
            foreach (byte b in data) sb.Append(b.ToString("x2", CultureInfo.InvariantCulture));
            return sb.ToString();
        }

        /// <summary>
        /// Splits on the separator; a null text gives null.
        /// </summary>
        public static string[] u(string text, bool trim, string separator, bool dropEmpty)
        {
            if (text == null) return null;
            string[] parts = text.Split(new string[] { separator }, StringSplitOptions.None);
            System.Collections.Generic.List<string> result = new System.Collections.Generic.List<string>();
            foreach (string part in parts)
            {
                string item = trim ? part.Trim() : part;
                if (dropEmpty && item.Length == 0) continue;
                result.Add(item);
            }
            return result.ToArray();
        }

        /// <summary>
        /// Returns the exception, or the first exception it wraps, that is of the given type; else null.
        /// </summary>
        public static Exception CastException(Exception ex, Type type)
        {
            for (Exception e = ex; e != null; e = e.InnerException)
            {
                if (type.IsInstanceOfType(e)) return e;
            }
            return null;
        }
    }
}
