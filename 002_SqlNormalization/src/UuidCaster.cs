/*
 * Converts a non-null value to text with the injected converter and upper-cases it; null maps to
 * DBNull.Value.
 */
namespace SqlNormalization
{
    using System;

    internal sealed class UuidCaster : ValueConverter
    {
        private ValueConverter2 converter;

        public UuidCaster(ValueConverter2 converter)
        {
            this.converter = converter;
        }

        public object ConvertValue(object value, LoadOptions options)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            try
            {
                string raw = this.converter.ConvertToString(value);
                return raw.ToUpper();
            }
            catch (Exception exception)
            {
                // Failures, including ToUpper on a null converter result, become a
                // UUID2VarcharCast error that keeps only the message.
                throw new CodedException("UUID2VarcharCast", exception.Message);
            }
        }
    }
}
