/*
 * Turns a DateTime or DateValue into the result of DateValue.I with a date format; null maps to
 * DBNull.Value, and any other type is rejected with a DateValueCast error.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;

    internal sealed class DateCaster : ValueConverter
    {
        public object ConvertValue(object value, LoadOptions options)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            // Default pattern; a non-empty options.brf replaces it.
            string format = "yyyy-MM-dd";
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
            throw new CodedException("DateValueCast", "The column type() is not the same as the object type(" + value.GetType().Name + ")");
        }
    }
}
