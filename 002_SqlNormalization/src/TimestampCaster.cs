/*
 * Formats DateTime and DateValue inputs through DateValue.I with a timestamp pattern; null maps to
 * DBNull.Value, and other types are rejected with a TimeStampValueCast error.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal sealed class TimestampCaster : ValueConverter
    {
        public object ConvertValue(object value, LoadOptions options)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            // Default pattern with a literal T and an offset suffix; a non-empty options.brf
            // replaces it.
            string format = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
            if (!StringHelper.IsNullOrEmpty(options.brf))
            {
                format = options.brf;
            }
            if (value is DateTime)
            {
                return new DateValue(((DateTime) value).Ticks).I(format, options.b);
            }
            if (value is DateValue)
            {
                return ((DateValue) value).I(format, options.b);
            }
            throw new CodedException("TimeStampValueCast", "The column type() is not the same as the object type(" + value.GetType().Name + ")");
        }
    }
}
