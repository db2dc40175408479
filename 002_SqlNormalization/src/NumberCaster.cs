/*
 * Converts a non-null value with the injected converter's ConvertToString and maps null to
 * DBNull.Value.
 */
namespace SqlNormalization
{
    using System;

    internal sealed class NumberCaster : ValueConverter
    {
        private ValueConverter2 converter;

        public NumberCaster(ValueConverter2 converter)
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
                return this.converter.ConvertToString(value);
            }
            catch (Exception exception)
            {
                // Any converter failure becomes a NumberValueCast error that carries only the
                // original message.
                throw new CodedException("NumberValueCast", exception.Message);
            }
        }
    }
}
