/*
 * Converts a non-null value to the number type picked by the target code given at construction,
 * using one ValueConverter3 per caster; null passes through as null, not DBNull.Value.
 */
namespace SqlNormalization
{
    internal sealed class NumericCaster : ValueConverter
    {
        private int targetType;
        private ValueConverter3 converter = new ValueConverter3();

        public NumericCaster(int targetType)
        {
            this.targetType = targetType;
        }

        public object ConvertValue(object value, LoadOptions options)
        {
            if (value == null)
            {
                return null;
            }
            // Each call passes a zero of the matching type as the second argument; codes 7 and
            // 0x15 both produce decimal.
            switch (this.targetType)
            {
                case 11:
                    return this.converter.GetValueAsInt(value, 0);

                case 12:
                    return this.converter.GetValueAsLong(value, 0L);

                case 14:
                    return this.converter.GetValueAsByte(value, 0);

                case 10:
                    return this.converter.GetValueAsShort(value, 0);

                case 15:
                    return this.converter.GetValueAsFloat(value, 0f);

                case 8:
                    return this.converter.GetValueAsDouble(value, (double) 0.0);

                case 7:
                case 0x15:
                    return this.converter.GetValueAsDecimal(value, 0M);
            }
            // Reached only for a code outside the eight handled; ColumnCasterFactory builds this
            // class only with those eight.
            throw new CodedException("NumericValueCast", "The column type() is not the same as the object type(" + value.GetType().Name + ")");
        }
    }
}
