/*
 * Formats TimeSpan and DateValue inputs through DateValue.I with a time pattern; null maps to
 * DBNull.Value, and other types are rejected with a TimeValueCast error.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal sealed class TimeCaster : ValueConverter
    {
        public object ConvertValue(object value, LoadOptions options)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            // A non-empty options.brf overrides this default.
            string format = "HH:mm:ss.fff";
            if (!StringHelper.IsNullOrEmpty(options.brf))
            {
                format = options.brf;
            }
            if (value is TimeSpan)
            {
                return new DateValue(((TimeSpan) value).Ticks).I(format, options.b);
            }
            if (value is DateValue)
            {
                return ((DateValue) value).I(format, options.b);
            }
            if (value is TimeSpanValue)
            {
                // A TimeSpanValue skips both the format and options.b and returns its own ToString
                // text.
                return value.ToString();
            }
            throw new CodedException("TimeValueCast", "The column type() is not the same as the object type(" + value.GetType().Name + ")");
        }
    }
}
